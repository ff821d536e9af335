/*
 * Theme choice stored by IPreferencias.ConfiguracaoTema: Claro, Escuro or Automatico.
 */
namespace ValraRen.Services;

public enum eConfiguracaoTema
{
    Claro,
    Escuro,
    Automatico
}
