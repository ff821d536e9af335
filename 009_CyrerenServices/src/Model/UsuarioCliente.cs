/*
 * Holds one client user's account: login, e-mail, password, name, role, profile, active and
 * administrator flags. Boolean flags control exporting and access to value, profitability and five
 * additional value fields. It also serves as the element type of the team list in
 * UsuarioClienteResponse.
 */
namespace Cyreren.Services.Model;

public class UsuarioCliente
{
    public int ID { get; set; }
    public int ClienteID { get; set; }
    public string Login { get; set; }
    public string Email { get; set; }
    public string Senha { get; set; }
    public string Nome { get; set; }
    public string Cargo { get; set; }
    public bool PermiteExportar { get; set; }
    public bool AcessaValor { get; set; }
    public bool AcessaRentabilidade { get; set; }
    public bool AcessaValorAdicional1 { get; set; }
    public bool AcessaValorAdicional2 { get; set; }
    public bool AcessaValorAdicional3 { get; set; }
    public bool AcessaValorAdicional4 { get; set; }
    public bool AcessaValorAdicional5 { get; set; }
    public bool Ativo { get; set; }
    public eUsuarioClientePerfil Perfil { get; set; }
    public bool Administrador { get; set; }
}
