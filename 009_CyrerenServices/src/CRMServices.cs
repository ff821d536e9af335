/*
 * Wraps calls to a remote HTTP API. Each method gets its own HttpClient from GetApi, sends one GET
 * or POST to a path relative to the base address, and turns the body into a model (using
 * Newtonsoft.Json) or into an int. DownloadDatabase chains requests: it starts a status lookup,
 * fetches a download link, and saves the content at that link as a uniquely named .zip in the
 * temporary folder. It then stamps that file with the server's last-modified date.
 */
using System.Net.Http.Headers;
using Newtonsoft.Json;
using Cyreren.Helpers;
using Cyreren.Services.Model;

namespace Cyreren.Services;

public static class CRMServices
{
    /// <summary>
    /// Resolved once, when the class is first used; every client from GetApi takes it as
    /// BaseAddress.
    /// </summary>
    private static readonly string URL_API_PREFIX = Helpers.Enderecos.Resolve("https://crm-api.example/");

    /// <summary>
    /// The |= adds TLS 1.1 and 1.2 to the process-wide set and keeps any protocols already enabled.
    /// Repeating this on every GetApi call leaves the value unchanged.
    /// </summary>
    static void SegurancaDoAzure()
    {
        System.Net.ServicePointManager.SecurityProtocol |= System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;
    }

    public static HttpClient GetApi()
    {
        return GetApi("");
    }

    /// <summary>
    /// A null or empty token leaves out the Authorization header. The caller owns the returned
    /// client and must dispose it, which every method here does with using.
    /// </summary>
    public static HttpClient GetApi(string token)
    {
        var http = new HttpClient();

        if (!string.IsNullOrEmpty(token))
        {
            http.DefaultRequestHeaders.Add("Authorization", "Bearer " + token);
        }
        SegurancaDoAzure();


        http.BaseAddress = new Uri(URL_API_PREFIX);
        return http;
    }

    public class RetornoLocalizacoes
    {
#pragma warning disable CS8618 // Non-nullable field must contain a non-null value when exiting constructor. Consider declaring as nullable.
        public int LocalizacoesDisponiveis { get; set; }
        public string ChaveGoogle { get; set; } = string.Empty;
#pragma warning restore CS8618 // Non-nullable field must contain a non-null value when exiting constructor. Consider declaring as nullable.
    }

    public class CloudDatabaseFile
    {
        public string fileName { get; set; } = string.Empty;
        public string url { get; set; } = string.Empty;
        public DateTime lastModifiedDate { get; set; }
    }


    /// <summary>
    /// The body is deserialized whatever the status code, so the result is null for an empty body
    /// or a JSON null.
    /// </summary>
    public static async Task<ClienteCRM?> GetClienteCRMAsync(string licenca)
    {
        using var http = GetApi();
        var urlAPI = $"clientes/licenca/{licenca}";
        var clienteCRMstr = await (await http.GetAsync(urlAPI)).Content.ReadAsStringAsync();

        return JsonConvert.DeserializeObject<ClienteCRM>(clienteCRMstr);
    }

    public static async Task<IEnumerable<UsuarioCliente>> GetAllUsuariosAsync(string token)
    {
        if (string.IsNullOrWhiteSpace(token))
            throw new ArgumentException(nameof(token));

        using var http = GetApi();
        http.DefaultRequestHeaders.Add("Authorization", "Bearer " + token);

        var urlAPI = $"v3/clientes/usuarios";
        string usuariosJson = await (await http.GetAsync(urlAPI)).Content.ReadAsStringAsync();
        // A null result, such as from a body of null, becomes an empty collection.
        return JsonConvert.DeserializeObject<IEnumerable<UsuarioCliente>>(usuariosJson) ?? [];
    }

    public static async Task<IEnumerable<UsuarioClienteResponse>> GetAllUsuariosCompletoAsync(string token)
    {
        if (string.IsNullOrWhiteSpace(token))
            throw new ArgumentException(nameof(token));

        using var http = GetApi();
        http.DefaultRequestHeaders.Add("Authorization", "Bearer " + token);

        var urlAPI = $"v3/clientes/usuarios/completo";
        string usuariosJson = await (await http.GetAsync(urlAPI)).Content.ReadAsStringAsync();
        return JsonConvert.DeserializeObject<IEnumerable<UsuarioClienteResponse>>(usuariosJson) ?? [];
    }

    public static async Task<int> GetQuantidadeUsuariosAsync(string token)
    {
        if (string.IsNullOrWhiteSpace(token))
            throw new ArgumentException(nameof(token));

        using var http = GetApi();
        http.DefaultRequestHeaders.Add("Authorization", "Bearer " + token);

        var urlAPI = $"clientes/usuarios/count";
        string quantidade = await (await http.GetAsync(urlAPI)).Content.ReadAsStringAsync();
        // Convert.ToInt32 accepts a plain integer with optional surrounding whitespace, so "12"
        // gives 12; any other text throws FormatException.
        return Convert.ToInt32(quantidade);
    }

    public static async Task<RetornoLocalizacoes> GetLocalizacoesDisponiveisAsync(string licenca)
    {
        using var http = GetApi();

        var urlAPI = $"clientes/{licenca}/geolocalizacoes";
        string retornoLocalizacoesString = await (await http.GetAsync(urlAPI)).Content.ReadAsStringAsync();

        return JsonConvert.DeserializeObject<RetornoLocalizacoes>(retornoLocalizacoesString);
    }

    public static async Task ConsomeGeolocalizacoes(int quantidade, string licenca)
    {
        using var http = GetApi();

        // The count travels in the path: for quantidade 3 the request is a bodyless POST to
        // clientes/{licenca}/geolocalizacoes/3.
        var urlAPI = $"clientes/{licenca}/geolocalizacoes/{quantidade}";
        var retorno = await http.PostAsync(urlAPI, null);

        if (!retorno.IsSuccessStatusCode)
        {
            throw new Exception("Não foi possível registrar as geolocalizações");
        }
    }

    public static async Task<CloudDatabaseFile?> GetOnlineDatabaseStatus(string key)
    {
        if (string.IsNullOrWhiteSpace(key)) throw new ArgumentNullException("Chave obrigatória");

        using var http = GetApi();
        var response = await http.GetAsync($"clientes/{key}/database/5.0.0.0", HttpCompletionOption.ResponseContentRead);

        // A 404 means no database is stored for this key and returns null. Any other failure
        // throws, with the response body as the message.
        if (response.StatusCode == System.Net.HttpStatusCode.NotFound)
        {
            return null;
        }

        if (!response.IsSuccessStatusCode)
        {
            throw new Exception(await response.Content.ReadAsStringAsync());
        }

        var responsestr = await response.Content.ReadAsStringAsync();

        return JsonConvert.DeserializeObject<CloudDatabaseFile>(responsestr);
    }

    public static async Task<string> DownloadDatabase(string key)
    {
        if (string.IsNullOrWhiteSpace(key))
        {
            throw new Exception("Chave obrigatória");
        }

        using var http = GetApi();
        http.Timeout = TimeSpan.FromMinutes(10);

        // Not awaited yet, so the status request runs while the link and the file are fetched.
        var statusDatabaseTask = GetOnlineDatabaseStatus(key);
        var downloadResponse = await http.GetAsync($"clientes/{key}/database/link/5.0.0.0");

        if (!downloadResponse.IsSuccessStatusCode)
        {
            throw new Exception("Banco de dados não encontrado");
        }

        // The link body becomes the next request URI as-is. An absolute URL overrides BaseAddress,
        // while a relative one is resolved against it.
        var responseStr = await downloadResponse.Content.ReadAsStringAsync();
        var dataResponse = await http.GetAsync(responseStr);

        if (!dataResponse.IsSuccessStatusCode)
        {
            throw new Exception("Erro ao baixar o banco de dados");
        }

        // The temporary folder may not exist yet on a first run.
        Directory.CreateDirectory(PastasPadrao.GetPastaTemporaria());
        var tempFilePath = Path.Combine(PastasPadrao.GetPastaTemporaria(), Guid.NewGuid().ToString() + ".zip");

        if (File.Exists(tempFilePath))
        {
            File.Delete(tempFilePath);
        }

        using (var fs = new FileStream(tempFilePath, FileMode.CreateNew))
        {
            await dataResponse.Content.CopyToAsync(fs);
        }

        var lastVersion = await statusDatabaseTask;
        var lastModifiedDate = lastVersion.lastModifiedDate;

        // GravarConfig later reads this time back with File.GetLastWriteTime to record which
        // server version is stored locally.
        File.SetLastWriteTimeUtc(tempFilePath, lastModifiedDate);

        return tempFilePath;
    }
}
