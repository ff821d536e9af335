/*
 * Three kinds of database, with Demonstracao as value 0 and therefore the default.
 */
namespace ValraRen.Views.Configuracoes
{
    public enum eTipoBanco
    {
        Demonstracao,
        Local,
        Nuvem,
    }

}
