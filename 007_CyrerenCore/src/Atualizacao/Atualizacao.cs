/*
 * Finds, downloads and checks an installer update for the running version. GetAtualizacao asks the
 * update service which installer matches the given version. It reuses any file already in the
 * per-user download folder whose MD5 matches the returned checksum, and otherwise downloads a
 * fresh copy and verifies it. When the service gives no data, the download folder is removed and
 * an empty string is returned; every other outcome yields a full installer path or an exception.
 * The folder helper recreates the folder on each call, so the other helpers can assume it exists.
 */
using Newtonsoft.Json;
using System;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography;
using System.Threading.Tasks;

namespace Cyreren.Core.Atualizacao
{
    /// <summary>
    /// Shape of the JSON body returned by the update query; the flow reads only URL and CheckSum.
    /// </summary>
    class InstaladorDownload
    {
        public string URL { get; set; }
        public Version Versao { get; set; }
        public string CheckSum { get; set; }
    }

    public static class Atualizacao
    {
        public static async Task<string> GetAtualizacao(Version versaoAtual)
        {
            // Major 0 is rejected as well as null, so a default Version such as 0.0 never reaches
            // the service.
            if (versaoAtual == null || versaoAtual.Major == 0)
                throw new ArgumentException(nameof(versaoAtual));
            var dados = await getDadosDownload(versaoAtual);
            if (dados == null)
            {
                // A non-success status or a null JSON body counts as no update, so any installer
                // left from an earlier run is discarded with the folder.
                limpaPastaDownloads();
                return "";
            }
            // Any file in the folder counts, not only the fixed installer name, as long as its
            // hash matches.
            string localInstalador = existeInstaladorBaixado(dados.CheckSum);
            if (!String.IsNullOrEmpty(localInstalador))
                return localInstalador;
            var instaladorBaixado = await baixaInstalador(dados.URL);
            // On mismatch the file is removed before throwing, so the next call's folder scan
            // cannot pick it up.
            if (!validaMD5(instaladorBaixado, dados.CheckSum))
            {
                File.Delete(instaladorBaixado);
                throw new InvalidDataException("O instalador baixado não corresponde ao checksum informado.");
            }
            return instaladorBaixado;
        }

        private static async Task<string> baixaInstalador(string url)
        {
            return await Task.Run(() =>
            {
                using (var webClient = new WebClient())
                {
                    // The name is always the same, so each download overwrites the previous one.
                    var local = Path.Combine(getPastaDownload(), "Cyreren.exe");
                    webClient.DownloadFile(new Uri(url), local);
                    return local;
                }
            });
        }

        private static void limpaPastaDownloads()
        {
            Directory.Delete(getPastaDownload(), true);
        }

        private static string getPastaDownload()
        {
            var dir = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "Cyreren", "Atualizacao");
            if (!Directory.Exists(dir))
                Directory.CreateDirectory(dir);
            return dir;
        }

        private static string existeInstaladorBaixado(string checkSum)
        {
            foreach (var item in Directory.GetFiles(getPastaDownload()))
                if (validaMD5(item, checkSum))
                    return item;
            return "";
        }

        private static bool validaMD5(string arquivo, string checkSum)
        {
            using (var md5 = MD5.Create())
            using (var stream = File.OpenRead(arquivo))
            {
                // Hash bytes become lowercase hex without dashes, e.g. AB-01 gives ab01. The
                // comparison is ordinal, so the service checksum must be lowercase to match.
                return BitConverter.ToString(md5.ComputeHash(stream)).Replace("-", "").ToLowerInvariant() == checkSum;
            }
        }

        private static async Task<InstaladorDownload> getDadosDownload(Version versaoAtual)
        {
            using (var http = new HttpClient())
            {
                // Adds TLS 1.1 and 1.2 to the process-wide protocol set while keeping whatever was
                // already enabled.
                ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                var url = Helpers.Enderecos.Resolve("https://crm-api.example/atualizacao/verifica/" + versaoAtual.ToString());
                var resposta = await http.GetAsync(url);
                if (!resposta.IsSuccessStatusCode)
                    return null;
                return JsonConvert.DeserializeObject<InstaladorDownload>(await resposta.Content.ReadAsStringAsync());
            }
        }

    }
}
