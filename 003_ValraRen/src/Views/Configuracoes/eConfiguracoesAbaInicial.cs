/*
 * Five start-tab options, Licenca through Sobre, numbered 0 to 4 by position.
 */
namespace ValraRen.Views.Configuracoes
{
    public enum eConfiguracoesAbaInicial
    {
        Licenca,
        BancoDeDados,
        Preferencias,
        Suporte,
        Sobre,
    }
}
