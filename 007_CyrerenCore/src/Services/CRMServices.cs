/*
 * Wraps calls to a CRM web API for client updates, client lookup by licence, geolocation quotas,
 * the cloud database download, plan quote requests and user contracting. Most methods get a fresh
 * HttpClient from GetApi and dispose of it when the call ends; GetApi sets the base address, an
 * optional bearer token and the TLS flags. SolicitaOrcamentoPlanoIndustriaAsync and ContratarAsync
 * instead build their own client and call an absolute URL. Some methods turn a failed status into
 * an exception, while the lookup methods deserialize the body without checking the status.
 */
using Newtonsoft.Json;
using Cyreren.Core.Model;
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace Cyreren.Core.Services
{
    public static class CRMServices
    {

        /// <summary>
        /// Relative paths such as "clientes" in the methods below resolve against this prefix
        /// through HttpClient.BaseAddress.
        /// </summary>
        private static string URL_API_PREFIX = Helpers.Enderecos.Resolve("https://crm-api.example/");

        private static void SegurancaDoAzure()
        {
            // The |= adds TLS 1.1 and 1.2 to the process-wide ServicePointManager setting and
            // keeps the protocols that are already enabled, so it affects every later connection
            // in the process.
            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
        }

        public static HttpClient GetApi()
        {
            return GetApi("");
        }

        public static HttpClient GetApi(String token)
        {
            HttpClient http = new HttpClient();

            // A null or empty token leaves out the Authorization header, which is how the
            // parameterless overload gets a client without credentials.
            if (!String.IsNullOrEmpty(token))
            {
                http.DefaultRequestHeaders.Add("Authorization", "Bearer " + token);
            }

            SegurancaDoAzure();
            http.BaseAddress = new Uri(URL_API_PREFIX);

            return http;
        }

        /// <summary>
        /// Request body for AtualizaCliente; with Newtonsoft defaults, null dates are serialized as
        /// JSON nulls.
        /// </summary>
        public class ClientePatch
        {
            public DateTime? UltimaAtualizacaoCloud { get; set; }
            public DateTime? UltimaAtualizacaoMobile { get; set; }
        }

        public static async Task AtualizaCliente(ClientePatch cliente, string token)
        {
            using (var http = GetApi(token))
            {
                string url = "clientes";

                // The PATCH method is built from its name, and the whole ClientePatch goes as
                // UTF-8 JSON to the base address plus "clientes".
                var request = new HttpRequestMessage(new HttpMethod("PATCH"), url)
                {
                    Content = new StringContent(JsonConvert.SerializeObject(cliente), Encoding.UTF8, "application/json")
                };

                var response = await http.SendAsync(request);
                var strRetorno = await response.Content.ReadAsStringAsync();
                if (!response.IsSuccessStatusCode)
                {
                    throw new Exception("Não foi possível atualizar o cliente");
                }
            }
        }

        public static async Task<ClienteCRM> GetClienteCRMAsync(string licenca)
        {
            using (var http = GetApi())
            {
                // The status code is not checked, so the result is whatever the response body
                // deserializes to, null included.
                var response = await http.GetAsync("clientes/licenca/" + licenca);
                var strRetorno = await response.Content.ReadAsStringAsync();
                var cliente = JsonConvert.DeserializeObject<ClienteCRM>(strRetorno);
                return cliente;
            }
        }

        public class RetornoLocalizacoes
        {
            public string ChaveGoogle { get; set; }
            public int LocalizacoesDisponiveis { get; set; }
        }

        public static async Task<RetornoLocalizacoes> GetLocalizacoesDisponiveisAsync(string licenca)
        {
            using (var http = GetApi())
            {
                // For licence "ABC" the request goes to the prefix plus
                // "clientes/ABC/geolocalizacoes"; the body maps to ChaveGoogle and
                // LocalizacoesDisponiveis.
                var url = $"clientes/{licenca}/geolocalizacoes";
                var response = await http.GetAsync(url);
                var strRetorno = await response.Content.ReadAsStringAsync();
                var retorno = JsonConvert.DeserializeObject<RetornoLocalizacoes>(strRetorno);
                return retorno;
            }
        }

        public static async Task ConsomeGeolocalizacoes(int quantidade, string licenca)
        {
            using (var http = GetApi())
            {
                // Posts with no body: quantity 3 for licence "ABC" becomes
                // "clientes/ABC/geolocalizacoes/3", and any status other than success throws.
                var url = $"clientes/{licenca}/geolocalizacoes/{quantidade}";
                var response = await http.PostAsync(url, null);
                if (!response.IsSuccessStatusCode)
                {
                    throw new Exception("Não foi possível registrar as geolocalizações");
                }
            }
        }

        public class CloudDatabaseFile
        {
            public string fileName { get; set; }
            public string url { get; set; }
            public DateTime lastModifiedDate { get; set; }
        }

        /// <summary>
        /// Fetches metadata about the cloud copy of the database for a key; DownloadDatabase reads
        /// its lastModifiedDate. A blank or whitespace key is rejected before any request is sent.
        /// </summary>
        public static async Task<CloudDatabaseFile> GetOnlineDatabaseStatus(string key)
        {
            if (string.IsNullOrWhiteSpace(key))
            {
                throw new Exception("Chave obrigatória");
            }

            using (var http = GetApi())
            {
                var response = await http.GetAsync("clientes/" + key + "/database/5.0.0.0");
                var strRetorno = await response.Content.ReadAsStringAsync();
                var arquivo = JsonConvert.DeserializeObject<CloudDatabaseFile>(strRetorno);
                return arquivo;
            }
        }

        public static async Task<string> DownloadDatabase(string key)
        {
            if (string.IsNullOrWhiteSpace(key))
            {
                throw new Exception("Chave obrigatória");
            }

            using (var http = GetApi())
            {
                // The status request starts here and runs while the link and the file download; it
                // is awaited only at the end, to date the file.
                var statusDatabaseTask = GetOnlineDatabaseStatus(key);

                var urlDatabaseResponse = await http.GetAsync("clientes/" + key + "/database/link/5.0.0.0");
                if (!urlDatabaseResponse.IsSuccessStatusCode)
                {
                    throw new Exception("Banco de dados não encontrado");
                }

                // The link endpoint answers with the file address as plain text, and that text is
                // used directly as the URI of the next request.
                var urlDatabase = await urlDatabaseResponse.Content.ReadAsStringAsync();

                var databaseResponse = await http.GetAsync(urlDatabase);
                if (!databaseResponse.IsSuccessStatusCode)
                {
                    throw new Exception("Erro ao baixar o banco de dados");
                }

                var tempFilePath = Path.Combine(Helpers.PastasPadrao.GetArquivoTemporario() + ".zip");

                // Any existing file at the temporary path is removed first, because
                // FileMode.CreateNew throws when the file already exists.
                if (File.Exists(tempFilePath))
                {
                    File.Delete(tempFilePath);
                }

                using (var fs = new FileStream(tempFilePath, System.IO.FileMode.CreateNew))
                {
                    await databaseResponse.Content.CopyToAsync(fs);
                }

                // Stamping the cloud modification time as the UTC write time gives the downloaded
                // file that time instead of the download time; the caller receives the path.
                var lastModifiedDate = (await statusDatabaseTask).lastModifiedDate;
                File.SetLastWriteTimeUtc(tempFilePath, lastModifiedDate);

                return tempFilePath;

            }

        }

        public static async Task SolicitaOrcamentoPlanoIndustriaAsync(string token)
        {
            // A blank or whitespace token also throws ArgumentNullException, not only a null one.
            if (string.IsNullOrWhiteSpace(token))
            {
                throw new ArgumentNullException(nameof(token));
            }

            // This client has no base address, so the full URL is resolved here and the TLS flags
            // are set inline rather than through GetApi.
            using (HttpClient http = new HttpClient())
            {
                ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                http.DefaultRequestHeaders.Add("Authorization", "Bearer " + token);

                var url = Helpers.Enderecos.Resolve("https://crm-api.example/clientes/SolicitarOrcamentoPlanoIndustria");
                HttpResponseMessage response = await http.GetAsync(url);

                if (!response.IsSuccessStatusCode)
                {
                    throw new Exception();
                }
            }
        }

        public static async Task<int> ContratarAsync(int usuarios, string token)
        {
            if (string.IsNullOrWhiteSpace(token))
            {
                throw new ArgumentNullException(nameof(token));
            }

            string url = Helpers.Enderecos.Resolve($"https://crm-api.example/clientes/usuarios/contratar/{usuarios}");

            using (HttpClient http = new HttpClient())
            {
                ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                http.DefaultRequestHeaders.Add("Authorization", "Bearer " + token);

                HttpResponseMessage response = await http.PostAsync(url, null);

                if (!response.IsSuccessStatusCode)
                {
                    var strRetorno = await response.Content.ReadAsStringAsync();
                    // On failure, the server's response text is included in the exception message.
                    throw new Exception("Erro ao contratar usuários: " + strRetorno);
                }

                // A successful body must be a plain integer: "5" gives 5, while non-numeric text
                // makes Convert.ToInt32 throw FormatException.
                return Convert.ToInt32(await response.Content.ReadAsStringAsync());
            }
        }


    }
}
