using System.Collections.Generic;
using Cyreren.Core.API;
using Cyreren.Core.Dados;
using Cyreren.Core.Seguranca;

namespace Cyreren.Core.Model
{
    /// <summary>
    /// Modelo de resposta do acesso a plataforma
    /// </summary>
    public class UsuarioClienteResponse
    {
        #region Atributos Gerais

        /// <summary>
        /// Id do Usuario
        /// </summary>
        public int ID { get; set; }
        /// <summary>
        /// Id do Cliente
        /// </summary>
        public int ClienteID { get; set; }
        /// <summary>
        /// E-mail do Usuario
        /// </summary>
        public string Email { get; set; }
        /// <summary>
        /// Senha do Usuario
        /// </summary>
        public string Senha { get; set; }
        /// <summary>
        /// Display name and job title of the user.
        /// </summary>
        public string Nome { get; set; }
        public string Cargo { get; set; }
        /// <summary>
        /// Verifica se o usuario tem permicao para exportar dados
        /// </summary>
        public bool PermiteExportar { get; set; }
        /// <summary>
        /// Verifica se o usuario tem permicao para visualizar valores financeiros
        /// </summary>
        public bool AcessaValor { get; set; }
        /// <summary>
        /// Like AcessaValor, each of these allows viewing one figure: profitability, or one of the
        /// five extra values.
        /// </summary>
        public bool AcessaRentabilidade { get; set; }
        public bool AcessaValorAdicional1 { get; set; }
        public bool AcessaValorAdicional2 { get; set; }
        public bool AcessaValorAdicional3 { get; set; }
        public bool AcessaValorAdicional4 { get; set; }
        public bool AcessaValorAdicional5 { get; set; }
        public bool Ativo { get; set; }

        #endregion

        #region Novo Acesso

        public eUsuarioClientePerfil Perfil { get; set; }
        public bool Administrador { get; set; }
        /// <summary>
        /// Nullable, so "not sent" stays apart from false.
        /// </summary>
        public bool? AcessoCompletoAosDados { get; set; }

        /// <summary>
        /// Users shown as this user's team.
        /// </summary>
        public List<UsuarioCliente> Equipe { get; set; }

        #endregion

        /// <summary>
        /// Each entry is one set of permissions, and each set is a list of type and value pairs.
        /// </summary>
        public List<ConjuntoPermissaoResponse> Permissoes { get; set; }
    }

    public class UsuarioClientePermissaoResponse
    {
        /// <summary>
        /// Kept as a plain int, where Permissao in LoginResponse uses eTipoColuna.
        /// </summary>
        public int Tipo { get; set; }
        public string Valor { get; set; }

        public static UsuarioClientePermissaoResponse GetFromPermissao(UsuarioClientePermissao permissao)
        {
            return new UsuarioClientePermissaoResponse()
            {
                Tipo = permissao.Tipo,
                Valor = permissao.Valor,
            };
        }
    }

    /// <summary>
    /// Named list type so a group of permissions can be nested inside Permissoes.
    /// </summary>
    public class ConjuntoPermissaoResponse : List<UsuarioClientePermissaoResponse>
    {
    }
}
