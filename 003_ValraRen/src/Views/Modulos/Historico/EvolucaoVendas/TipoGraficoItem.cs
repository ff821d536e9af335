/*
 * Holds one chart-type option: an image, its eTipoGrafico value, a name and a description, each
 * settable only at initialization.
 */
using System.Windows.Media;

namespace ValraRen.Views.Modulos.Historico.EvolucaoVendas;

public struct TipoGraficoItem
{
    public ImageSource Imagem { get; init; }
    public eTipoGrafico TipoGrafico { get; init; }
    public string Nome { get; init; }
    public string Descricao { get; init; }
}
