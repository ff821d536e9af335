/*
 * Client statuses are numbered implicitly 0 to 2; an unset value reads as Ativo.
 */
namespace Cyreren.Core.Model {
    public enum eStatusCliente {
        Ativo,
        Inativo,
        Implantacao
    }
}
