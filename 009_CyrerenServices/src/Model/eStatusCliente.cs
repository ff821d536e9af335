/*
 * Status values numbered in declaration order: Ativo 0, Inativo 1, Implantacao 2.
 */
namespace Cyreren.Services.Model;

public enum eStatusCliente
{
    Ativo,
    Inativo,
    Implantacao
}
