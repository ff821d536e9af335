/*
 * One telemetry event: buffered by Telemetria, written to the backup file and sent in a
 * TelemetriaRequest.
 */
using System;

namespace Cyreren.Core.Telemetria
{
    public class TelemetriaEvento
    {
        public eTipoEvento TipoEvento { get; set; }
        public DateTime Data { get; set; }
        public string Descricao { get; set; } = string.Empty;
        public string Versao { get; set; } = string.Empty;
    }
}
