/*
 * Six period lengths, from Diario (0) to Anual (5).
 */
namespace ValraRen.Model;

public enum eTipoPeriodo
{
    Diario,
    Mensal,
    Bimestral,
    Trimestral,
    Semestral,
    Anual
}
