/*
 * A telemetry record as returned by GetTelemetriasAsync: server-assigned ID and client ID, the
 * event fields and the user GUID.
 */
using System;
using Cyreren.Core.Licenciamento;

namespace Cyreren.Core.Telemetria
{
    public class TelemetriaRetorno
    {
        public int ID { get; set; }
        public int ClienteID { get; set; }
        public eTipoEvento TipoEvento { get; set; }
        public DateTime Data { get; set; }
        public string Descricao { get; set; }
        public string GuidUsuario { get; set; }
        public eSistema Sistema { get; set; }
        public string Versao { get; set; }
    }
}
