/*
 * Device identity sent with each telemetry request.
 */
namespace Cyreren.Core.Telemetria
{
    public class Dispositivo
    {
        public string Descricao { get; set; } = string.Empty;
        public string Guid { get; set; } = string.Empty;
    }
}
