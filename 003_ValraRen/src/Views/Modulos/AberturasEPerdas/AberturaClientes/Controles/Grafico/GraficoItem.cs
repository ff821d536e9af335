/*
 * Holds one chart point: an opened quantity tied to a period, plus its display text.
 */
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes.Controles.Grafico;

public class GraficoItem
{
    public required double QuantidadeAberta { get; set; }
    public required Periodo Periodo { get; set; }
    /// <summary>
    /// Because the property is required, callers must set it when creating the object, so that
    /// value replaces the string.Empty default.
    /// </summary>
    public required string DescricaoQuantidadeAberta { get; set; } = string.Empty;
}
