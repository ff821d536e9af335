/*
 * Immutable value pairing a month count with a text description, both set only at initialization.
 */
namespace Views.Modulos.AberturasEPerdas.TotalAberturas;

public struct ListaFidelizacaoItem
{
    public int Meses { get; init; }
    public string Descricao { get; init; }
}
