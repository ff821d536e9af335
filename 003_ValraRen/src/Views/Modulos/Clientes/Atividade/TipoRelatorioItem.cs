/*
 * Value-type record pairing an optional image and description with a report type, settable only
 * during initialization.
 */
using System.Windows.Media;

namespace ValraRen.Views.Modulos.Clientes.Atividade
{
    public struct TipoRelatorioItem
    {
        public ImageSource? Imagem { get; init; }
        public string? Descricao { get; init; }
        public eTipoRelatorio TipoRelatorio { get; init; }
    }
}
