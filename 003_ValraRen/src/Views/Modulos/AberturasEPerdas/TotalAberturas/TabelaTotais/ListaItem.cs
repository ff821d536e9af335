/*
 * Init-only row of per-entity totals: opened clients, their share of the total, fidelized clients
 * and the fidelization rate.
 */
namespace Views.Modulos.AberturasEPerdas.TotalAberturas.TabelaTotais;

public class ListaItem
{
    public int EntidadeID { get; init; }
    public string? EntidadeNome { get; init; }
    public int ClientesAbertos { get; init; }
    public float PercentualDoTotal { get; init; }
    public int ClientesFidelizados { get; init; }
    public float TaxaFidelizacao { get; init; }
    /// <summary>
    /// Identifiers of the opened clients; the class does not enforce that the array length equals
    /// ClientesAbertos.
    /// </summary>
    public int[] ClientesAbertosIDs { get; init; }
}
