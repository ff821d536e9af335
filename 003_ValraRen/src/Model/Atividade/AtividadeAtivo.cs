/*
 * Describes the eTipoAtividade.Ativo state for display with fixed singular and plural labels and
 * two brushes. AtividadeFactory returns it for that enum value.
 */
using System.Windows.Media;

namespace ValraRen.Model.Atividade
{
    public class AtividadeAtivo : IAtividade
    {
        public eTipoAtividade TipoAtividade
        {
            get { return eTipoAtividade.Ativo; }
        }

        public string DescricaoSingular
        {
            get { return "Ativo"; }
        }

        public string DescricaoPlural
        {
            get { return "Ativos"; }
        }

        /// <summary>
        /// Each read builds a new brush, so two reads never return the same object.
        /// </summary>
        public SolidColorBrush BackgroundColor
        {
            get { return new SolidColorBrush(Color.FromRgb(234, 245, 252)); }
        }

        public SolidColorBrush ForegroundColor
        {
            get { return new SolidColorBrush(Color.FromRgb(52, 159, 233)); }
        }
    }

}
