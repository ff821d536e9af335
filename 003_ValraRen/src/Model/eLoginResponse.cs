/*
 * Five login results. Sucesso is 0, so an unassigned value reads as success.
 */
namespace ValraRen.Model;

public enum eLoginResponse
{
    Sucesso,
    SenhaInvalida,
    LicencaSemLoginNaNuvem,
    ErroDesconhecido,
    SemConexao
}
