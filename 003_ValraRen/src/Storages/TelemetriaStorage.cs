using System.Reflection;
using Cyreren.Services;
using Cyreren.Services.Licenciamento;

namespace ValraRen.Storages;

/// <summary>
/// The program's one telemetry record (Cyreren.Services.Telemetria), kept in the maps folder and
/// stamped with this assembly's version.
/// </summary>
public static class TelemetriaStorage
{
    private static readonly Cyreren.Services.Telemetria.Telemetria _telemetria = new(PastasPadrao.GetPastaMapas());
    private static readonly string _versao = Assembly.GetExecutingAssembly().GetName().Version?.ToString() ?? "";

    public static void RegistrarEvento(string descricao) => _telemetria.RegistrarEvento(descricao, _versao);

    public static void RegistrarErro(string descricao) => _telemetria.RegistrarErro(descricao, _versao);

    public static void RegistrarInicio() => _telemetria.RegistrarInicio(_versao);

    public static void RegistrarEncerramento() => _telemetria.RegistrarEncerramento(_versao);

    /// <summary>
    /// Without a token (demo, or no sign-in) the events stay in the local backup.
    /// </summary>
    public static async Task EnviaTelemetriaAsync(string? token)
    {
        if (string.IsNullOrEmpty(token))
            return;

        await _telemetria.EnviarAsync(eSistema.Mapas, token);
    }
}
