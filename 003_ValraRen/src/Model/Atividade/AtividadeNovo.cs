/*
 * Supplies the labels and brushes shown for eTipoAtividade.Novo. AtividadeFactory returns a new
 * instance of this class for that value.
 */
using System.Windows.Media;

namespace ValraRen.Model.Atividade
{
    public class AtividadeNovo : IAtividade
    {
        public eTipoAtividade TipoAtividade
        {
            get { return eTipoAtividade.Novo; }
        }

        public string DescricaoSingular
        {
            get { return "Novo"; }
        }

        public string DescricaoPlural
        {
            get { return "Novos"; }
        }

        /// <summary>
        /// Each access constructs a separate brush, so callers never share one brush object between
        /// reads.
        /// </summary>
        public SolidColorBrush BackgroundColor
        {
            get { return new SolidColorBrush(Color.FromRgb(232, 248, 238)); }
        }

        public SolidColorBrush ForegroundColor
        {
            get { return new SolidColorBrush(Color.FromRgb(32, 191, 85)); }
        }
    }

}
