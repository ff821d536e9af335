/*
 * Holds the display labels and brushes for eTipoAtividade.Recuperado. AtividadeFactory hands out a
 * new instance whenever it is asked for that enum value.
 */
using System.Windows.Media;

namespace ValraRen.Model.Atividade
{
    public class AtividadeRecuperado : IAtividade
    {
        public eTipoAtividade TipoAtividade
        {
            get { return eTipoAtividade.Recuperado; }
        }

        public string DescricaoSingular
        {
            get { return "Recuperado"; }
        }

        public string DescricaoPlural
        {
            get { return "Recuperados"; }
        }

        /// <summary>
        /// No brush is cached: every read returns a newly built SolidColorBrush.
        /// </summary>
        public SolidColorBrush BackgroundColor
        {
            get { return new SolidColorBrush(Color.FromRgb(241, 235, 251)); }
        }

        public SolidColorBrush ForegroundColor
        {
            get { return new SolidColorBrush(Color.FromRgb(123, 63, 223)); }
        }
    }

}
