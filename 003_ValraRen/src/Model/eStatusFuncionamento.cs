/*
 * Operating status: operational, temporarily closed or permanently closed, numbered 0 to 2.
 */
namespace ValraRen.Model;

public enum eStatusFuncionamento
{
    Operacional,
    TemporariamenteFechado,
    PermanentementeFechado
}
