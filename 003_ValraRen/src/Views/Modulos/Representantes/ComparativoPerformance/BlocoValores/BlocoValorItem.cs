/*
 * Immutable data for one item in a card's chart: title, raw value, current and previous formatted
 * values, and growth.
 */
namespace ValraRen.Views.Modulos.Representantes.ComparativoPerformance.BlocoValores;

public readonly struct BlocoValorItem
{
    public required string Titulo { get; init; }
    public required double Valor { get; init; }
    public required string ValorFormatado { get; init; }
    public required string ValorFormatadoAnterior { get; init; }
    public required float Crescimento { get; init; }
}
