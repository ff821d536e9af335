/*
 * Forecast modes: intelligent, simple or none, numbered 0 to 2.
 */
namespace ValraRen.Services;

public enum eTipoPrevisao
{
    Inteligente,
    Simples,
    SemPrevisao
}
