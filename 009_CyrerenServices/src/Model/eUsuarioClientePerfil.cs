/*
 * Names three user profiles numbered 1 to 3; default value 0 matches none.
 */
namespace Cyreren.Services.Model;

public enum eUsuarioClientePerfil
{
    Usuario = 1,
    Supervisor = 2,
    Administrador = 3
}
