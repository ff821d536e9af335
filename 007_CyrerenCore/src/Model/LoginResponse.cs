/*
 * Carry the result of a platform login: a status code, the user, that user's permission entries as
 * column type plus value, an access token and the associated CRM client.
 */
using Cyreren.Core.Dados;
using Cyreren.Core.Seguranca;

namespace Cyreren.Core.Model
{
    /// <summary>
    /// Modelo de resposta do acesso a plataforma
    /// </summary>
    public class LoginResponse
    {
        public eLoginResponse StatusRetorno { get; set; }
        public Usuario Usuario { get; set; }
        public System.Collections.Generic.List<Permissao> Permissoes { get; set; }
        public string Token { get; set; }
        public ClienteCRM Cliente { get; set; }
    }

    public class Permissao
    {
        public eTipoColuna Tipo { get; set; }
        public string Valor { get; set; } = "";
    }
}
