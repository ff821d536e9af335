/*
 * Static helpers that call the HTTP API at Settings.API_URL: login, license lookup, telemetry and
 * customer requests. Every call creates its own HttpClient and adds TLS 1.1 and 1.2 to the
 * process-wide ServicePointManager setting. Login reports every outcome as an eLoginResponse code
 * instead of throwing, and it checks the license's cloud-login status when the login request
 * fails. The remaining public calls throw on a non-success status.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using System.Web;
using Newtonsoft.Json;
using ValraRen.Configuration;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using Cyreren.Services.Model;

namespace ValraRen.Services
{
    public static class CrmServices
    {
        public static async Task<LoginResponse> LoginAsync(string login, string senha, string chaveLicenca)
        {
            // Empty arguments throw here, outside the try, so they are not turned into SemConexao.
            ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(login, senha, chaveLicenca);

            try
            {
                using HttpClient http = new HttpClient { Timeout = TimeSpan.FromMinutes(1) };

                // The |= only adds protocols to those already enabled, and the setting applies to
                // every later connection in the process.
                ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

                // Login and password travel as URL path segments. Each is URL-encoded so
                // characters such as '/' or spaces stay inside their segment.
                string url = $"{Settings.API_URL}/v3/clientes/usuarios/{HttpUtility.UrlEncode(login)}/{HttpUtility.UrlEncode(senha)}";
                HttpResponseMessage response = await http.GetAsync(url);

                if (!response.IsSuccessStatusCode)
                {
                    // If the license lookup throws, for example with "Cliente não encontrado", the
                    // outer catch returns SemConexao.
                    if (!await GetClientePossuiDatabaseNuvemAsync(chaveLicenca))
                    {
                        return new LoginResponse { StatusRetorno = eLoginResponse.LicencaSemLoginNaNuvem };
                    }

                    // Any failing status other than 404 falls through, and its body is parsed as
                    // if it were a success.
                    if (response.StatusCode == HttpStatusCode.NotFound)
                    {
                        return new LoginResponse { StatusRetorno = eLoginResponse.SenhaInvalida };
                    }
                }

                // A body that is not valid JSON throws and ends up as SemConexao.
                CrmLoginResponse loginResponse = JsonConvert.DeserializeObject<CrmLoginResponse>(await response.Content.ReadAsStringAsync());

                if (loginResponse == null)
                {
                    return new LoginResponse { StatusRetorno = eLoginResponse.ErroDesconhecido };
                }

                // The license returned by the server must equal the caller's key, or the result is
                // SenhaInvalida. A missing Cliente throws and is caught as SemConexao.
                if (loginResponse.Cliente.ChaveLicenca != chaveLicenca)
                {
                    return new LoginResponse { StatusRetorno = eLoginResponse.SenhaInvalida };
                }

                return new LoginResponse
                {
                    StatusRetorno = eLoginResponse.Sucesso,
                    Permissoes = loginResponse.Permissoes,
                    Usuario = CrmLoginResponse.ConvertToUsuario(loginResponse),
                    Token = loginResponse.Token,
                    Cliente = loginResponse.Cliente
                };
            }
            catch 
            {
                // Every exception is reported as SemConexao, including parsing and lookup
                // failures.
                return new LoginResponse { StatusRetorno = eLoginResponse.SemConexao };
            }
        }

        
        /// <summary>
        /// Returns null on a non-success status. Unlike login, this path has no /v3 segment and the
        /// key is appended without URL encoding.
        /// </summary>
        private static async Task<ClienteCRM> GetClienteCrmAsync(string chaveLicenca)
        {
            ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(chaveLicenca);

            using HttpClient http = new HttpClient();

            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

            // Com licenca
            string url = Settings.API_URL + "/clientes/licenca/" + chaveLicenca;
            HttpResponseMessage response = await http.GetAsync(url);

            if (!response.IsSuccessStatusCode)
            {
                return null;
            }

            ClienteCRM cliente = JsonConvert.DeserializeObject<ClienteCRM>(await response.Content.ReadAsStringAsync());

            return cliente;
        }

        /// <summary>
        /// Sends name and email as JSON keys "Name" and "Email". On failure the response body
        /// becomes the exception message.
        /// </summary>
        public static async Task RegistraNovoUsuarioAsync(string nome, string email)
        {
            using HttpClient http = new HttpClient();

            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
            string url = Settings.API_URL + "/telemetrias/novousuario";

            string json = JsonConvert.SerializeObject(new
            {
                Name = nome,
                Email = email,
            });

            HttpResponseMessage response = await http.PostAsync(url, new StringContent(json, Encoding.UTF8, "application/json"));

            if (!response.IsSuccessStatusCode)
                throw new Exception(await response.Content.ReadAsStringAsync());
        }
        
        public static async Task SolicitaOrcamentoPlanoIndustriaAsync(string token)
        {
            string url = Settings.API_URL + "/clientes/SolicitarOrcamentoPlanoIndustria";
            // The token is checked after the URL is built but before any request is sent.
            ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(token);

            using HttpClient http = new HttpClient();

            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
            // The token is sent as a Bearer authorization header.
            http.DefaultRequestHeaders.Add("Authorization", "Bearer " + token);

            HttpResponseMessage response = await http.GetAsync(url);

            // The exception carries no message or status, so callers only learn that the request
            // failed.
            if (!response.IsSuccessStatusCode)
                throw new Exception();
        }

        public static async Task EnviarSugestao(string emailUsuario, bool versaoDemonstracao, string versao, string sugestao)
        {
            string url = Settings.API_URL + "/clientes/sugestao";

            using HttpClient http = new HttpClient();
            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

            // The JSON keys come from the parameter names: emailUsuario, versaoDemonstracao,
            // versao and sugestao.
            string json = JsonConvert.SerializeObject(new { emailUsuario, versaoDemonstracao, versao, sugestao });

            HttpResponseMessage response = await http.PostAsync(url, new StringContent(json, Encoding.UTF8, "application/json"));

            if (!response.IsSuccessStatusCode)
                throw new Exception();
        }

        public static async Task SolicitarPeriodoGratis(string nome, string email, string telefone, string empresa)
        {
            string url = Settings.API_URL + "/clientes/solicitarPeriodoGratis";

            using HttpClient http = new HttpClient();
            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

            // The keys are nome, email, telefone and empresa, taken from the parameter names.
            string json = JsonConvert.SerializeObject(new { nome, email, telefone, empresa });

            HttpResponseMessage response = await http.PostAsync(url, new StringContent(json, Encoding.UTF8, "application/json"));

            if (!response.IsSuccessStatusCode)
                throw new Exception();
        }

        internal static async Task<bool> GetClientePossuiDatabaseNuvemAsync(string chaveLicenca)
        {
            // A null client comes from a non-success lookup. It is turned into an exception, so a
            // true or false result only comes back when the license is found.
            ClienteCRM cliente = await GetClienteCrmAsync(chaveLicenca);

            if (cliente == null)
                throw new Exception("Cliente não encontrado");

            return cliente.PossuiLoginNaNuvem;
        }
    }
}
