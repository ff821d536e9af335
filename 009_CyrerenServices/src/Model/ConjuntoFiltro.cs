/*
 * A named list of Filtro items, adding no members to List.
 */
namespace Cyreren.Services.Model;

public class ConjuntoFiltro : List<Filtro>
{

}
