namespace SelriVik.Models;

/// <summary>
/// Only Inativo blocks the run; Implantacao is treated as active.
/// </summary>
public enum eStatusCliente
{
    /// <summary>
    /// 0
    /// </summary>
    Ativo,

    /// <summary>
    /// 1
    /// </summary>
    Inativo,

    /// <summary>
    /// 2
    /// </summary>
    Implantacao,
}
