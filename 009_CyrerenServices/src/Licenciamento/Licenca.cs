/*
 * Works out the usage licence for a system. It first reads an encrypted backup file from the
 * Cyreren folder. If there is none, it reads a client key from one of two folders and asks a
 * remote API, and the HTTP status sets the licence status. SalvaCopiaLocal writes the same
 * "licenca.backup" path with the encrypt helper that pairs with the decrypt call in
 * TryGetLicencaLocal. GetLicencaDemonstracao gives a licence with empty texts and the
 * demonstration status.
 */
using Newtonsoft.Json;
using Cyreren.Services.Helpers;
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;

namespace Cyreren.Services.Licenciamento
{
    public class Licenca
    {
        public string RazaoSocial { get; init; } = "";
        public string Chave { get; init; } = "";
        public eStatusLicenca StatusLicenca { get; init; }


        /// <summary>
        /// Returns null when the backup file is absent. Otherwise it decrypts the file text and
        /// deserializes it, so the file must hold what SalvaCopiaLocal wrote.
        /// </summary>
        internal static Licenca TryGetLicencaLocal()
        {
            String arq = Path.Combine(PastasPadrao.GetPastaCyreren(), "licenca.backup");
            if (!File.Exists(arq))
                return null;

            var desencriptado = CriptografiaHelpers.DesencriptarParaComputadorAtual(File.ReadAllText(arq));

            return JsonConvert.DeserializeObject<Licenca>(desencriptado);
        }

        public static Licenca GetLicencaDemonstracao()
        {
            return new Licenca { RazaoSocial = "", Chave = "", StatusLicenca = eStatusLicenca.Demonstracao };
        }

        /// <summary>
        /// The local backup takes precedence, and the API is called only when no backup file
        /// exists. A missing key file makes GetChaveLicencaEmDiretorios throw before any request.
        /// An online result is not saved here, so SalvaCopiaLocal must be called separately.
        /// </summary>
        public static async Task<Licenca> GetLicencaAsync(eSistema sistema)
        {
            var lic = TryGetLicencaLocal();
            if (lic == null)
                lic = await GetLicencaOnlineAsync(GetChaveLicencaEmDiretorios(), sistema);

            return lic;
        }

        public void SalvaCopiaLocal()
        {
            var json = JsonConvert.SerializeObject(this);
            var criptografado = CriptografiaHelpers.EncriptarParaComputadorAtual(json);
            File.WriteAllText(Path.Combine(PastasPadrao.GetPastaCyreren(), "licenca.backup"), criptografado);
        }

        public static async Task<Licenca> GetLicencaOnlineAsync(string chaveLicenca, eSistema sistema)
        {
            // The key is escaped so characters such as '/' stay inside one path segment, and the
            // system enum is sent as its integer value.
            var url = Enderecos.Resolve($"https://crm-api.example/clientes/{Uri.EscapeDataString(chaveLicenca)}/licenca/{(int)sistema}");
            var http = new HttpClient();
            HttpResponseMessage response;
            try
            {
                // OR-ing adds TLS 1.1 and 1.2 to the process-wide protocol set without removing
                // protocols already enabled.
                ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                response = await http.GetAsync(url);
                String retorno = await response.Content.ReadAsStringAsync();

                Licenca lic;
                // Only 401 and 200 produce a licence, both with the response body as RazaoSocial:
                // 401 gives a blocked licence and 200 a validated one. 400, 404 and any other
                // status throw.
                switch (response.StatusCode)
                {
                    case HttpStatusCode.BadRequest:
                        throw new Exception("Não foi possível validar a licença e uso, tente mais tarde. Detalhes: API Bad request.");
                    case HttpStatusCode.NotFound://Licença não existe
                        throw new Exception("Licença não encontrada. Detalhes: API Not Found.");
                    case HttpStatusCode.Unauthorized:
                        lic = new Licenca { RazaoSocial = retorno, Chave = chaveLicenca, StatusLicenca = eStatusLicenca.LicencaBloqueada };
                        break;                        
                    case HttpStatusCode.OK:
                        lic = new Licenca { RazaoSocial = retorno, Chave = chaveLicenca, StatusLicenca = eStatusLicenca.Validado };
                        break;
                    default:
                        throw new Exception("Não foi possível validar a licença e uso, tente mais tarde. Detalhes: Retorno inexperado.");
                }
                return lic;
            }
            finally
            {
                // Runs on both return and exception, so the client is disposed either way.
                http?.Dispose();
            }
        }

        internal static String GetChaveLicencaEmDiretorios()
        {
            // The folders are searched in this order: the first idCliente.lcs with non-empty text
            // wins, and an empty file is skipped.
            String[] enderecos = [PastasPadrao.GetPastaAnalises(), PastasPadrao.GetPastaMapas()];
            foreach (String end in enderecos)
            {
                string arq = Path.Combine(end, "idCliente.lcs");
                if (File.Exists(arq))
                {
                    var chave = File.ReadAllText(arq);
                    if (!String.IsNullOrEmpty(chave))
                        return chave;
                }

            }

            throw new Exception("Licença não encontrada");
        }

    }
}
