/*
 * Identifies the sending device by an id text and a description.
 */
namespace Cyreren.Services.Telemetria;

public class Dispositivo
{
    public string Guid { get; set; } = string.Empty;
    public string Descricao { get; set; } = string.Empty;
}
