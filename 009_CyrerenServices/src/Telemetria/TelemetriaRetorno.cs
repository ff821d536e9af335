/*
 * An event as returned by the telemetry query, adding its id, client id, system and user id. Its
 * Data holds only a date, with no time of day.
 */
using Cyreren.Services.Licenciamento;
namespace Cyreren.Services.Telemetria;
public class TelemetriaRetorno
{
    public int ID { get; set; }
    public int ClienteID { get; set; }
    public eTipoEvento TipoEvento { get; set; }
    public string Descricao { get; set; } = string.Empty;
    public DateOnly Data { get; set; }
    public eSistema Sistema { get; set; }
    public string GuidUsuario { get; set; } = string.Empty;
    public string Versao { get; set; } = string.Empty;
}
