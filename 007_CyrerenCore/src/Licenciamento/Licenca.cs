/*
 * Resolves the licence for a system by asking the licence API. It falls back to an encrypted local
 * copy in licenca.backup and finally to a demonstration licence. Each server answer is saved
 * locally. The stored copy is read for offline fallback and also for recovering the key, with
 * idCliente.lcs files as a second key source. Offline use is limited by Validade, set seven days
 * ahead on each server answer.
 */
using Newtonsoft.Json;
using Cyreren.Core.Helpers;
using System;
using System.IO;
using System.Net;
using System.Threading.Tasks;

namespace Cyreren.Core.Licenciamento
{
    public class Licenca
    {
        /// <summary>
        /// Template whose *guidCliente* and *sistema* placeholders are replaced on each request.
        /// </summary>
        private static readonly string URL_LICENCA = Helpers.Enderecos.Resolve(@"https://crm-api.example/clientes/*guidCliente*/licenca/*sistema*");

        public string RazaoSocial { get; private set; }
        public eStatusLicenca StatusLicenca { get; private set; }
        public string Chave { get; private set; }
        /// <summary>
        /// Last day the licence may be used without a server check; a loaded copy past this date is
        /// marked blocked.
        /// </summary>
        public DateTime Validade { get; private set; }

        public Licenca(string razaoSocial, eStatusLicenca statusLicenca, string chave, DateTime validade)
        {
            RazaoSocial = razaoSocial;
            StatusLicenca = statusLicenca;
            Chave = chave;
            Validade = validade;
        }

        public static Licenca GetLicencaDemonstracao()
        {
            return new Licenca("", eStatusLicenca.Demonstracao, "", DateTime.Today);
        }

        /// <summary>
        /// Returns the saved copy, already marked blocked if expired, or a new demonstration
        /// licence when no backup file exists.
        /// </summary>
        public static Licenca GetLicencaLocal()
        {
            return GetCopiaLocal() ?? GetLicencaDemonstracao();
        }

        public async static Task<Licenca> GetLicencaAsync(eSistema sistema)
        {
            var chaveLicenca = RecuperaChaveLicenca();

            // Null means neither key source held a key. This overload returns null, while the one
            // below turns a blank key into a demonstration licence.
            if (chaveLicenca == null)
                return null;

            return await GetLicencaAsync(chaveLicenca, sistema);
        }

        public async static Task<Licenca> GetLicencaAsync(string chaveLicenca, eSistema sistema)
        {
            if (string.IsNullOrWhiteSpace(chaveLicenca))
                return GetLicencaDemonstracao();

            // A network failure, a Bad Request or an unexpected status code falls back to the
            // local copy. NotFound is not a failure, so the demonstration licence it yields is
            // also saved over the backup.
            try
            {
                var licenca = await GetLicencaServidorAsync(chaveLicenca, sistema);
                licenca.SalvaCopiaLocal();
                return licenca;
            }
            catch { }
            return GetLicencaLocal();
        }

        private static Licenca GetCopiaLocal()
        {
            var caminhoArquivoBackup = Path.Combine(PastasPadrao.GetPastaCyreren(), "licenca.backup");

            if (!File.Exists(caminhoArquivoBackup))
                return null;

            // Deserialising works despite the private setters because Json.NET calls the public
            // constructor and matches JSON properties to its parameters by name.
            var licenca = JsonConvert.DeserializeObject<Licenca>(Criptografia.Criptografia.DesencriptarParaComputadorAtual(File.ReadAllText(caminhoArquivoBackup)));

            // For example, a copy saved with Validade seven days ahead becomes blocked on the
            // eighth day after the last successful check.
            if (licenca.Validade < DateTime.Today)
            {
                licenca.StatusLicenca = eStatusLicenca.LicencaBloqueada;
            }
            return licenca;
        }

        private void SalvaCopiaLocal()
        {
            // Write failures are only logged to the console, so the server licence is still
            // returned when the backup cannot be saved.
            try
            {
                var json = JsonConvert.SerializeObject(this);
                var jsonEncriptado = Criptografia.Criptografia.EncriptarParaUsuarioAtual(json);

                var caminhoArquivoBackup = Path.Combine(PastasPadrao.GetPastaCyreren(), "licenca.backup");
                File.WriteAllText(caminhoArquivoBackup, jsonEncriptado);
            }
            catch (Exception err)
            {
                Console.WriteLine("Erro ao gravar cópia local da licença.");
                Console.WriteLine(err.Message);
            }
        }

        private async static Task<Licenca> GetLicencaServidorAsync(string chaveLicenca, eSistema sistema)
        {
            using (var http = new System.Net.Http.HttpClient())
            {
                // Adds TLS 1.1 and 1.2 to the process-wide protocol set and keeps any protocols
                // already enabled.
                ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

                var url = URL_LICENCA
                    .Replace("*guidCliente*", Uri.EscapeDataString(chaveLicenca))
                    .Replace("*sistema*", ((int)sistema).ToString());

                var response = await http.GetAsync(url);
                var content = await response.Content.ReadAsStringAsync();
                var validade = DateTime.Today.AddDays(7); //Data máxima que o cliente pode usar offline

                switch (response.StatusCode)
                {
                    case System.Net.HttpStatusCode.BadRequest:
                        throw new Exception("Não foi possível validar a licença e uso, tente mais tarde. (API Bad request)");

                    case HttpStatusCode.NotFound:
                        return GetLicencaDemonstracao();

                    // For both blocked and valid licences, the response body is stored as the
                    // company name.
                    case HttpStatusCode.Unauthorized: //Licença bloqueada
                        return new Licenca(content, eStatusLicenca.LicencaBloqueada, chaveLicenca, validade);

                    case HttpStatusCode.OK:
                        return new Licenca(content, eStatusLicenca.Validado, chaveLicenca, validade);

                    default:
                        throw new Exception("Não foi possível validar a licença e uso, tente mais tarde. (Retorno inexperado)");
                }
            }
        }

        internal static string RecuperaChaveLicenca()
        {
            // The backup key wins. The idCliente.lcs files are read only when the backup is
            // missing or holds no key.
            return RecuperaChaveLicencaDeArquivoLicenca() ??
                   RecuperaChaveLicencaDeArquivoIdCliente();
        }

        internal static string RecuperaChaveLicencaDeArquivoLicenca()
        {
            var caminhoArquivoBackup = Path.Combine(PastasPadrao.GetPastaCyreren(), "licenca.backup");

            if (!File.Exists(caminhoArquivoBackup))
                return null;

            var licenca = JsonConvert.DeserializeObject<Licenca>(Criptografia.Criptografia.DesencriptarParaComputadorAtual(File.ReadAllText(caminhoArquivoBackup)));
            return licenca.Chave;
        }

        internal static string RecuperaChaveLicencaDeArquivoIdCliente()
        {
            // Análises is checked before Mapas, empty files are skipped, and the content is
            // returned as read, without trimming.
            string[] pastasPadrao = new string[] { PastasPadrao.GetPastaAnalises(), PastasPadrao.GetPastaMapas() };

            foreach (var pasta in pastasPadrao)
            {
                var caminhoArquivoChaveLicenca = System.IO.Path.Combine(pasta, "idCliente.lcs");

                if (File.Exists(caminhoArquivoChaveLicenca))
                {
                    var chave = File.ReadAllText(caminhoArquivoChaveLicenca);
                    if (!string.IsNullOrEmpty(chave))
                        return chave;
                }
            }
            return null;
        }
    }
}
