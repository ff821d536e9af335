/*
 * Same five names in the same order as eConfiguracoesAbaInicial, so each pair shares a value from
 * 0 to 4.
 */
namespace ValraRen.Views.Configuracoes
{
    public enum eTipoPaginaPreferencias
    {
        Licenca,
        BancoDeDados,
        Preferencias,
        Suporte,
        Sobre
    }
}
