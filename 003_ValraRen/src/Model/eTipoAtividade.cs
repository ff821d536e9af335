/*
 * Activity kinds with explicit values from 1 to 6, each carrying a Description label, so 0 names
 * no kind.
 */
using System.ComponentModel;

namespace ValraRen.Model;

public enum eTipoAtividade
{
    [Description("Ativo")]
    Ativo = 1,
    [Description("Novo")]
    Novo = 2,
    [Description("Recuperado")]
    Recuperado = 3,
    [Description("Quase inativo")]
    QuaseInativo = 4,
    [Description("Inativo")]
    Inativo = 5,
    [Description("Nunca comprou")]
    NaoComprou = 6
}
