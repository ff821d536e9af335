/*
 * Checks that Telemetria delivers each recorded item once. A start, an event saved to the backup
 * and an error recorded afterwards go out over two EnviarAsync calls. The server then lists each
 * description a single time for this machine, and the backup ends empty.
 */
using Cyreren.Core.Licenciamento;
using Xunit;

namespace Cyreren.Core.Tests;

public class TelemetriaTests
{
    [Fact]
    public async Task RecordedEventsAreSentOnceAndTheBackupEmptied()
    {
        using var servidor = new ServidorCrm();
        Directory.CreateDirectory(Helpers.PastasPadrao.GetPastaIntegrador());
        // The GUID in each description tells this run's events apart from others listed under the
        // same machine name.
        var marca = Guid.NewGuid().ToString();

        var telemetria = new Telemetria.Telemetria(Helpers.PastasPadrao.GetPastaIntegrador());
        telemetria.RegistrarInicio("1.2.3");
        telemetria.RegistrarEvento("Importação " + marca, "1.2.3");
        telemetria.SalvaBackup();
        telemetria.RegistrarErro("Falha " + marca, "1.2.3");
        await telemetria.EnviarAsync(eSistema.Integrador, "");
        // A second send must add nothing on the server.
        await telemetria.EnviarAsync(eSistema.Integrador, "");

        var recebidas = (await telemetria.GetTelemetriasAsync(Environment.MachineName)).ToList();
        Assert.Single(recebidas, t => t.Descricao == "Importação " + marca && t.Sistema == eSistema.Integrador);
        Assert.Single(recebidas, t => t.Descricao == "Falha " + marca);
        Assert.Empty(Telemetria.BackupTelemetria.GetEventos());
    }
}
