namespace ValraRen.Model;

/// <summary>
/// Activity state of one element (customer, city...) on a date, with its sale dates.
/// </summary>
public record ElementoTipoAtividade : IElementoTipoAtividade
{
    public int ElementoID { get; init; }
    public eTipoAtividade TipoAtividade { get; init; }
    public DateOnly PrimeiraVenda { get; init; }
    public DateOnly PenultimaVenda { get; init; }
    public DateOnly UltimaVenda { get; init; }
    public string Status { get; init; } = "";
}
