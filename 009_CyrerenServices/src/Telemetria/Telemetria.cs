/*
 * Collects usage telemetry in memory and ships it to a remote API. The Registrar methods stamp
 * each event with the UTC time and version and append it to an in-memory list, logging errors
 * instead of throwing them. SalvaBackup and EnviarAsync move that list into BackupTelemetria's
 * file and then clear it. Dispose appends whatever is still in memory, so events survive until a
 * send deletes the file. GetTelemetriasAsync reads back the stored events for one user.
 */
using System.Net.Http.Json;
using System.Text;
using Newtonsoft.Json;
using Cyreren.Services.Licenciamento;

namespace Cyreren.Services.Telemetria;

public class Telemetria : IDisposable
{
    private string _urlApiTelemetria;
    /// <summary>
    /// Holds events recorded since the last backup or send. Clearing it after each move to the file
    /// keeps Dispose from writing those events twice.
    /// </summary>
    private List<TelemetriaEvento> _eventos = new();
    public Telemetria(string pastaTemporaria)
    {
        _urlApiTelemetria = Helpers.Enderecos.Resolve("https://crm-api.example/v2/telemetrias");
    }

    /// <summary>
    /// Quando alguém abre o programa.
    /// </summary>
    /// <param name="versao"></param>
    public void RegistrarInicio(string versao)
    {
        try
        {
            AdicionarEvento(eTipoEvento.Abertura, versao);
        }
        catch (Exception e)
        {
            Console.WriteLine($"Erro: {e.Message}");
        }
    }

    /// <summary>
    /// Quando alguém fecha o programa.
    /// </summary>
    /// <param name="versao"></param>
    public void RegistrarEncerramento(string versao)
    {
        try
        {
            AdicionarEvento(eTipoEvento.Encerramento, versao);
        }
        catch (Exception e)
        {
            Console.WriteLine($"Erro: {e.Message}");
        }
    }

    /// <summary>
    /// Registra o uso de algum recurso do programa.
    /// </summary>
    /// <param name="descricao"></param>
    public void RegistrarEvento(string descricao, string versao)
    {
        try
        {
            AdicionarEvento(eTipoEvento.Evento, versao, descricao);
        }
        catch (Exception e)
        {
            Console.WriteLine($"Erro: {e.Message}");
        }
    }

    /// <summary>
    /// Recurso para registrar algum erro durante o uso do programa.
    /// </summary>
    /// <param name="descricao">Mensagem de erro</param>
    /// <param name="versao"></param>
    public void RegistrarErro(string descricao, string versao)
    {
        try
        {
            AdicionarEvento(eTipoEvento.Erro, versao, descricao);
        }
        catch (Exception e)
        {
            Console.WriteLine($"Erro: {e.Message}");
        }
    }

    /// <summary>
    /// Abertura and Encerramento pass no description, so it stays empty.
    /// </summary>
    private void AdicionarEvento(eTipoEvento tipo, string versao, string descricao = "")
    {
        try
        {
            var evento = new TelemetriaEvento
            {
                Data = DateTime.UtcNow,
                Descricao = descricao,
                TipoEvento = tipo,
                Versao = versao
            };
            _eventos.Add(evento);

        }
        catch (Exception e)
        {
            Console.WriteLine($"Erro: {e.Message}");
        }
    }

    public void SalvaBackup()
    {
        BackupTelemetria.Adicionar(_eventos);
        // Clearing after the append means a later Dispose or EnviarAsync does not add these events
        // to the file again.
        _eventos.Clear();
    }

    /// <summary>
    /// Método para enviar as telemetrias para o cloud.
    /// </summary>
    /// <returns></returns>
    public async Task EnviarAsync(eSistema sistema, string token)
    {
        try
        {
            // Memory is merged into the file first, so one read yields every pending event, both
            // from this session and from earlier saved runs.
            BackupTelemetria.Adicionar(_eventos);
            var eventos = BackupTelemetria.GetEventos();
            await EnviaDadosAsync(eventos, sistema, token);
            // Both stores are emptied only after EnviaDadosAsync returns. If the file read throws,
            // control jumps to the catch and memory keeps its events.
            _eventos.Clear();
            BackupTelemetria.ExcluiBackup();
        }
        catch (Exception e)
        {
            Console.WriteLine($"Erro: {e.Message}");
        }
    }

    /// <summary>
    /// Pesquisa as telemetrias do usuário informado.
    /// </summary>
    /// <param name="guidUsuario"></param>
    /// <returns></returns>
    public async Task<IEnumerable<TelemetriaRetorno>> GetTelemetriasAsync(string guidUsuario)
    {
        // The |= adds TLS 1.1 and 1.2 to the process-wide allowed protocols without removing any
        // others.
        System.Net.ServicePointManager.SecurityProtocol |= System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;
        using var http = new HttpClient();
        // The user id is escaped so that characters such as & or spaces cannot break the query
        // string.
        var url = _urlApiTelemetria + $"?guidUsuario={System.Uri.EscapeDataString(guidUsuario)}";
        var response = await http.GetAsync(url);
        // Exceptions from the request or from parsing are not caught here and reach the caller.
        var retorno =
            JsonConvert.DeserializeObject<IEnumerable<TelemetriaRetorno>>(await response.Content.ReadAsStringAsync());
        return retorno;
    }

    private async Task EnviaDadosAsync(List<TelemetriaEvento> eventos, eSistema sistema, string token)
    {
        try
        {
            // The device id is the machine name, and its description is the fixed text Windows.
            var request = new TelemetriaRequest
            {
                Sistema = sistema,
                Dispositivo = new Dispositivo
                {
                    Guid = Environment.MachineName,
                    Descricao = "Windows"
                },
                Eventos = eventos
            };

            var body = JsonConvert.SerializeObject(request);

            using var http = CRMServices.GetApi(token);
            var response = await http.PostAsync(_urlApiTelemetria, new StringContent(body, System.Text.Encoding.UTF8, "application/json"));
            // A failed status is turned into an exception so it lands in the catch below. That
            // catch logs the message, the URL and the full details instead of rethrowing.
            if (!response.IsSuccessStatusCode)
                throw new Exception(response.Content.ToString());
        }
        catch (Exception e)
        {
            Console.WriteLine($"Erro ao enviar telemetria: {e.Message}");
            Console.WriteLine($"URL: {_urlApiTelemetria}");
            Console.WriteLine($"Detalhes: {e.ToString()}");
        }
    }

    public void Dispose()
    {
        try
        {
            //Adiciona a memória no cache para enviar depois, caso algum erro aconteça antes de enviar.
            BackupTelemetria.Adicionar(_eventos);
        }
        catch (Exception e)
        {
            Console.WriteLine($"Erro: {e.Message}");
        }
    }
}
