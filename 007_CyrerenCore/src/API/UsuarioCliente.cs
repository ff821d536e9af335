/*
 * Wraps the company API's customer-user endpoints: one sign-in call, plus list, read, create,
 * update and delete calls for the users of the customer named by a bearer token. Each call opens
 * its own client from CRMServices.GetApi and disposes it when the call ends, so calls share no
 * state. Reads go through GetAsync, which turns 404 into a default value. Create and update go
 * through SendAsync, which sends the request object as JSON. Only LoginAsync opens its client
 * without a token.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Cyreren.Core.Model;
using Cyreren.Core.Services;
using Newtonsoft.Json;

namespace Cyreren.Core.API
{
    /// <summary>
    /// A customer user of the company API, with the calls that sign in and manage the users of the
    /// signed-in customer (the bearer token names the customer).
    /// </summary>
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

        /// <summary>
        /// Shape of the login response body; it is private and used only to deserialize the reply
        /// inside LoginAsync.
        /// </summary>
        private class RetornoLogin
        {
            public UsuarioCliente Usuario { get; set; }
            public List<ConjuntoPermissaoResponse> Permissoes { get; set; }
            public string Token { get; set; }
            public ClienteCRM Cliente { get; set; }
        }

        /// <summary>
        /// GET v3/clientes/usuarios/{email}/{senha}. A refused login comes back with StatusRetorno
        /// SenhaInvalida and no user, customer or token; the user's permission sets come back as one list.
        /// </summary>
        public static async Task<LoginResponse> LoginAsync(string email, string senha)
        {
            using (var http = CRMServices.GetApi())
            {
                // Email and password are URL-encoded because they travel as path segments; a slash
                // or question mark in either would otherwise break the route.
                var response = await http.GetAsync($"v3/clientes/usuarios/{WebUtility.UrlEncode(email)}/{WebUtility.UrlEncode(senha)}");
                // Both 404 and 401 are reported as a wrong password; any other failure status
                // reaches EnsureSuccessStatusCode and throws HttpRequestException instead of
                // returning a status.
                if (response.StatusCode == HttpStatusCode.NotFound || response.StatusCode == HttpStatusCode.Unauthorized)
                    return new LoginResponse { StatusRetorno = eLoginResponse.SenhaInvalida };
                response.EnsureSuccessStatusCode();

                var retorno = JsonConvert.DeserializeObject<RetornoLogin>(await response.Content.ReadAsStringAsync());
                // A success status whose body is empty or carries no user does not count as a
                // sign-in, so it maps to ErroDesconhecido rather than throwing.
                if (retorno == null || retorno.Usuario == null)
                    return new LoginResponse { StatusRetorno = eLoginResponse.ErroDesconhecido };

                // Permission sets are flattened: each ConjuntoPermissaoResponse is enumerated, and
                // every permission becomes one Permissao with its Tipo cast to eTipoColuna, so two
                // sets of two permissions give a list of four. A null Permissoes yields an empty
                // list.
                return new LoginResponse
                {
                    StatusRetorno = eLoginResponse.Sucesso,
                    Usuario = new Seguranca.Usuario(retorno.Usuario, null),
                    Permissoes = (retorno.Permissoes ?? new List<ConjuntoPermissaoResponse>()).SelectMany(conjunto => conjunto)
                        .Select(permissao => new Permissao { Tipo = (eTipoColuna)permissao.Tipo, Valor = permissao.Valor }).ToList(),
                    Token = retorno.Token,
                    Cliente = retorno.Cliente
                };
            }
        }

        /// <summary>GET v3/clientes/usuarios.</summary>
        public static async Task<IEnumerable<UsuarioCliente>> GetAll(string token)
        {
            // A 404 comes back from GetAsync as null and is replaced by an empty list, so callers
            // can enumerate the result without a null check.
            return await GetAsync<IEnumerable<UsuarioCliente>>("v3/clientes/usuarios", token) ?? new List<UsuarioCliente>();
        }

        /// <summary>GET v3/clientes/usuarios/completo: every user with team and permission sets.</summary>
        public static async Task<IEnumerable<UsuarioClienteResponse>> GetAllWithPermissions(string token)
        {
            return await GetAsync<IEnumerable<UsuarioClienteResponse>>("v3/clientes/usuarios/completo", token) ?? new List<UsuarioClienteResponse>();
        }

        /// <summary>GET v3/clientes/usuarios/{id}; null when there is no such user.</summary>
        public static Task<UsuarioClienteResponse> Get(int id, string token)
        {
            return GetAsync<UsuarioClienteResponse>($"v3/clientes/usuarios/{id}", token);
        }

        /// <summary>GET v2/clientes/usuarios/{id}/ultimoacesso?email=; null when the user never signed in.</summary>
        public static Task<DateTime?> GetUltimoAcesso(int id, string email, string token)
        {
            // Null also results when the body is the JSON literal null, not only on a 404.
            return GetAsync<DateTime?>($"v2/clientes/usuarios/{id}/ultimoacesso?email={WebUtility.UrlEncode(email)}", token);
        }

        /// <summary>POST v3/clientes/usuarios.</summary>
        public static Task<UsuarioCliente> CreateAsync(UsuarioClienteRequest usuario, string token)
        {
            return SendAsync(HttpMethod.Post, "v3/clientes/usuarios", usuario, token);
        }

        /// <summary>PUT v3/clientes/usuarios/{id}.</summary>
        public static Task<UsuarioCliente> UpdateAsync(UsuarioClienteRequest usuario, int id, string token)
        {
            return SendAsync(HttpMethod.Put, $"v3/clientes/usuarios/{id}", usuario, token);
        }

        /// <summary>DELETE v3/clientes/usuarios/{id}.</summary>
        public static async Task DeleteAsync(int id, string token)
        {
            using (var http = CRMServices.GetApi(token))
            {
                var response = await http.DeleteAsync($"v3/clientes/usuarios/{id}");
                // Unlike GetAsync, this call does not treat 404 specially: every non-success
                // status throws, and the message carries the response body.
                if (!response.IsSuccessStatusCode)
                    throw new Exception("Não foi possível excluir o usuário: " + await response.Content.ReadAsStringAsync());
            }
        }

        /// <summary>
        /// Shared GET helper: a 404 yields default(T), which is null for the reference and nullable
        /// types used here; other failures throw HttpRequestException from EnsureSuccessStatusCode.
        /// </summary>
        private static async Task<T> GetAsync<T>(string url, string token)
        {
            using (var http = CRMServices.GetApi(token))
            {
                var response = await http.GetAsync(url);
                if (response.StatusCode == HttpStatusCode.NotFound)
                    return default(T);
                response.EnsureSuccessStatusCode();
                return JsonConvert.DeserializeObject<T>(await response.Content.ReadAsStringAsync());
            }
        }

        private static async Task<UsuarioCliente> SendAsync(HttpMethod method, string url, UsuarioClienteRequest usuario, string token)
        {
            using (var http = CRMServices.GetApi(token))
            {
                var request = new HttpRequestMessage(method, url)
                {
                    Content = new StringContent(JsonConvert.SerializeObject(usuario), Encoding.UTF8, "application/json")
                };
                var response = await http.SendAsync(request);
                // The body is read before the status check so that the error message can include
                // the server's text.
                var corpo = await response.Content.ReadAsStringAsync();
                if (!response.IsSuccessStatusCode)
                    throw new Exception("Não foi possível salvar o usuário: " + corpo);
                // On success the body is deserialized as the saved user, and that user is what
                // CreateAsync and UpdateAsync return.
                return JsonConvert.DeserializeObject<UsuarioCliente>(corpo);
            }
        }
    }
}
