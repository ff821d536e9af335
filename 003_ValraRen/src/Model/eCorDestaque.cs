/*
 * Four highlight kinds, Neutro, Valor, KPI and Informacao, numbered 0 to 3.
 */
namespace ValraRen.Model;

public enum eCorDestaque
{
    Neutro,
    Valor,
    KPI,
    Informacao,
}
