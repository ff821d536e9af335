/*
 * A named list of Permissao items, adding no members to List.
 */
namespace Cyreren.Services.Model;

public class ConjuntoPermissao : List<Permissao>
{
    
}
