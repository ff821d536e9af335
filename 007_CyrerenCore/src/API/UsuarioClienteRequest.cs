/*
 * Holds a customer user request as settable properties. The access flags are independent booleans,
 * and permissions travel as a list of type and value pairs shaped like UsuarioClientePermissao.
 */
using System.Collections.Generic;
using Cyreren.Core.Model;

namespace Cyreren.Core.API
{
    /// <summary>
    /// Body sent to the company API to create or change a customer user.
    /// </summary>
    public class UsuarioClienteRequest
    {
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
        /// <summary>
        /// Nullable, unlike the other flags: left unset it stays null rather than false, so a third
        /// state can be sent.
        /// </summary>
        public bool? AcessoCompletoAosDados { get; set; }
        public int[] Equipe { get; set; }
        public List<UsuarioClientePermissaoRequest> Permissoes { get; set; }
    }

    public class UsuarioClientePermissaoRequest
    {
        public int Tipo { get; set; }
        public string Valor { get; set; }

        /// <summary>
        /// The only constructor, so every permission entry is created with both its type and its
        /// value.
        /// </summary>
        public UsuarioClientePermissaoRequest(int tipo, string valor)
        {
            Tipo = tipo;
            Valor = valor;
        }
    }
}
