/*
 * The body posted to the telemetry API: the system, the sending device and the batch of events.
 */
using Cyreren.Services.Licenciamento;

namespace Cyreren.Services.Telemetria;

public class TelemetriaRequest
{
    public eSistema Sistema { get; set; }
    public Dispositivo Dispositivo { get; set; } = new Dispositivo();
    public List<TelemetriaEvento> Eventos { get; set; } = new List<TelemetriaEvento>();
}
