/*
 * Bundles an image, an eTipoEvolucao value, a name and a description, all fixed once initialized.
 */
using ValraRen.Model;

namespace ValraRen.Views.Modulos.Historico.LinhaDoTempo.Visualizacoes
{
    /// <summary>
    /// A default instance leaves Imagem, Nome and Descricao null.
    /// </summary>
    public struct TipoEvolucaoItem
    {
        public System.Windows.Media.ImageSource Imagem { get;init; } 
        public eTipoEvolucao TipoEvolucao { get; init; } 
        public string Nome { get;init; } 
        public string Descricao { get; init; }
    }
}
