/*
 * The two concrete theme colours, Light and Dark, with no automatic option.
 */
namespace ValraRen.Services;

public enum eCorTema
{
    Light,
    Dark
}
