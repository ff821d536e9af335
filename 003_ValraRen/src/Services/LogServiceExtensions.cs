/*
 * Zips the BI and integrator log folders into the temporary folder and uploads the archives as one
 * multipart POST to the API's log maintenance endpoint, using a bearer token.
 * EnviarArquivosLogParaCyreren throws when neither log folder exists. The upload throws on a
 * non-success status, using the response body as the exception message.
 */
using System.Net.Http;
using System.IO;
using System.Net;
using Newtonsoft.Json;
using Cyreren.Helpers;
using Cyreren.Services;
using Serilog;
using HttpClient = System.Net.Http.HttpClient;

namespace ValraRen.Services;

public static partial class LogService
{
    public static async Task EnviarArquivosLogParaCyreren(string token)
    {
        var anexos = GetLogFilesPath();
        if (anexos.Length == 0)
            throw new Exception("Não há arquivos de log para serem enviados");

        await EnviaArquivosLog(token, anexos);
    }

    #region Internals

    internal static async Task EnviaArquivosLog(string token, string[] anexos)
    {
        const string URL  = "/manutencao/log";
        var          http = new HttpClient();
        try
        {
            var _apiUrl = Configuration.Settings.API_URL + URL;
            // Adds TLS 1.1 and 1.2 to the process-wide protocol flags, which affects every later
            // connection that relies on ServicePointManager, not only this request.
            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

            http.DefaultRequestHeaders.Add("Authorization", "Bearer " + token);

            using var form = new MultipartFormDataContent();

            foreach (var anexo in anexos)
            {
                // Each archive is read fully into memory and added under the same form field name,
                // files, carrying its own file name.
                var fileContent = new ByteArrayContent(await File.ReadAllBytesAsync(anexo));
                fileContent.Headers.ContentType = System.Net.Http.Headers.MediaTypeHeaderValue.Parse("multipart/form-data");
                form.Add(fileContent, "files", Path.GetFileName(anexo));
            }

            var result = await http.PostAsync(_apiUrl, form);
            if (!result.IsSuccessStatusCode)
            {
                
                var content = await result.Content.ReadAsStringAsync();
                throw new Exception(content);
            }
                

        }
        finally
        {
            http?.Dispose();
        }
    }

    internal static string[] GetLogFilesPath()
    {
        var biPath   = Path.Combine(PastasPadrao.GetPastaMapas(),       "logs");
        var intPath  = Path.Combine(PastasPadrao.GetPastaIntegrador(), "logs");

        var anexos = new List<string>();

        // Produces at most two archives, with BI first. A folder that does not exist is skipped
        // rather than causing a failure.
        if (Directory.Exists(biPath))
            anexos.Add(CompactHelpers.CompactZipDirectory(biPath, "LogsBI", PastasPadrao.GetPastaTemporaria()));

        if (Directory.Exists(intPath))
            anexos.Add(CompactHelpers.CompactZipDirectory(intPath, "LogsIntegrador", PastasPadrao.GetPastaTemporaria()));

        return anexos.ToArray();
    }
    #endregion
}
