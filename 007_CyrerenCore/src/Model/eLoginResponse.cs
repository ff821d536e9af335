/*
 * Login outcomes with explicit codes 0 to 4; an unset value defaults to Sucesso.
 */
namespace Cyreren.Core.Model
{
    public enum eLoginResponse
    {
        Sucesso = 0,
        SenhaInvalida = 1,
        LicencaSemLoginNaNuvem = 2,
        ErroDesconhecido = 3,
        SemConexao = 4
    }
}
