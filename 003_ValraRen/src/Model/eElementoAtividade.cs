/*
 * Cliente is 1 and Cidade is 2, so the default value 0 matches no member.
 */
namespace ValraRen.Model;

public enum eElementoAtividade
{
    Cliente = 1,
    Cidade = 2
}
