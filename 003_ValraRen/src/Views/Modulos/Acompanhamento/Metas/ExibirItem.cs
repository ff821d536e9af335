/*
 * Immutable display entry pairing an eExibirMeta option with its description and image.
 */
using System.Windows.Media;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas
{
    public struct ExibirItem
    {
        public eExibirMeta Exibir { get; init; }
        public string Descricao { get; init; }
        public ImageSource Imagem { get; init; }
    }
}
