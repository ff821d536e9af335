/*
 * Seven value formats, from Texto (0) to PercentualUmaCasa (6).
 */
namespace ValraRen.Model;

public enum eFormatoValor
{
    Texto,
    Numerico,
    Dinheiro,
    DecimalUmaCasa,
    DecimalDuasCasas,
    Data,
    PercentualUmaCasa
}
