/*
 * Gives eTipoAtividade.QuaseInativo its two-word singular and plural labels and its brush pair.
 * AtividadeFactory returns an instance of it for that value.
 */
using System.Windows.Media;

namespace ValraRen.Model.Atividade
{
    public class AtividadeQuaseInativo : IAtividade
    {
        public eTipoAtividade TipoAtividade
        {
            get { return eTipoAtividade.QuaseInativo; }
        }

        public string DescricaoSingular
        {
            get { return "Quase Inativo"; }
        }

        public string DescricaoPlural
        {
            get { return "Quase Inativos"; }
        }

        /// <summary>
        /// The getter allocates a new brush each time, so two reads yield distinct objects with
        /// equal colours.
        /// </summary>
        public SolidColorBrush BackgroundColor
        {
            get { return new SolidColorBrush(Color.FromRgb(255, 246, 229)); }
        }

        public SolidColorBrush ForegroundColor
        {
            get { return new SolidColorBrush(Color.FromRgb(246, 166, 0)); }
        }
    }

}
