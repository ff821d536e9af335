/*
 * Evolution comparison modes: not shown, previous period or previous year, numbered 0 to 2.
 */
namespace ValraRen.Model;

public enum eTipoEvolucao
{
    NaoExibir,
    PeriodoAnterior,
    AnoAnterior
}
