/*
 * Five styles for a column total, returned by IElemento.EstiloTotalColuna and numbered 0 to 4.
 */
namespace ValraRen.Model;

public enum eEstiloTotalColuna
{
    Dinheiro,
    Texto,
    Numerico,
    Percentual,
    Evolucao
}
