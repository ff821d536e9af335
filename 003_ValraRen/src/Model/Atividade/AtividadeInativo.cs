/*
 * Describes the eTipoAtividade.Inativo state with fixed singular and plural labels and a
 * background and foreground brush. AtividadeFactory creates it for that value.
 */
using System.Windows.Media;

namespace ValraRen.Model.Atividade
{
    public class AtividadeInativo : IAtividade
    {
        public eTipoAtividade TipoAtividade
        {
            get { return eTipoAtividade.Inativo; }
        }

        public string DescricaoSingular
        {
            get { return "Inativo"; }
        }

        public string DescricaoPlural
        {
            get { return "Inativos"; }
        }

        /// <summary>
        /// A new SolidColorBrush is created on every read, so instances cannot be compared by
        /// reference.
        /// </summary>
        public SolidColorBrush BackgroundColor
        {
            get { return new SolidColorBrush(Color.FromRgb(255, 237, 237)); }
        }

        public SolidColorBrush ForegroundColor
        {
            get { return new SolidColorBrush(Color.FromRgb(255, 83, 83)); }
        }
    }

}
