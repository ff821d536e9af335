/*
 * Per-element activity record with id, kind, first, penultimate and last sale dates, and status,
 * all init-only.
 */
namespace ValraRen.Model;

public interface IElementoTipoAtividade
{
    int ElementoID { get; init; }
    eTipoAtividade TipoAtividade { get; init; }
    DateOnly PrimeiraVenda { get; init; }
    DateOnly PenultimaVenda { get; init; }
    DateOnly UltimaVenda { get; init; }
    string Status { get; init; }
}
