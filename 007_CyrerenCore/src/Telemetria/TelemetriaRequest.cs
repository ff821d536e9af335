/*
 * Body posted to the telemetry endpoint: the batched events plus the system and device that
 * produced them.
 */
using Cyreren.Core.Licenciamento;
using System.Collections.Generic;

namespace Cyreren.Core.Telemetria
{
    public class TelemetriaRequest
    {
        public List<TelemetriaEvento> Eventos { get; set; } = new List<TelemetriaEvento>();
        public eSistema Sistema { get; set; }
        public Dispositivo Dispositivo { get; set; } = new Dispositivo();
    }
}
