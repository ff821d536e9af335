/*
 * Carries a client user as returned in a response. It has the same fields as UsuarioCliente except
 * Login, and adds an optional full-data-access flag, the user's team as UsuarioCliente entries and
 * a list of ConjuntoPermissao.
 */
using System.Collections.Generic;

namespace Cyreren.Services.Model;

public class UsuarioClienteResponse
{
    public int ID { get; set; }
    public int ClienteID { get; set; }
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
    /// <summary>
    /// Nullable, so an absent value stays distinct from an explicit false.
    /// </summary>
    public bool? AcessoCompletoAosDados { get; set; }
    public List<UsuarioCliente> Equipe { get; set; }
    public List<ConjuntoPermissao> Permissoes { get; set; }
}
