/*
 * One recorded event: its kind, description, UTC time and program version.
 */
namespace Cyreren.Services.Telemetria;

public class TelemetriaEvento
{
    public eTipoEvento TipoEvento { get; set; }
    public string Descricao { get; set; } = string.Empty;
    public DateTime Data { get; set; }
    public string Versao { get; set; } = string.Empty;
}
