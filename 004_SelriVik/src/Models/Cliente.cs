/*
 * Customer data parsed from the licence lookup response; only Status decides whether the run
 * continues.
 */
namespace SelriVik.Models;

public class Cliente
{
    public string RazaoSocial { get; set; } = string.Empty;
    public eStatusCliente Status { get; set; }
}
