/*
 * Forwards telemetry events, errors, start-up and shutdown to one lazily created Telemetria
 * instance. Each call is tagged with the entry assembly's version, or the executing assembly's
 * when there is no entry assembly.
 */
using Cyreren.Core.Helpers;
using Cyreren.Core.Telemetria;
using System.Reflection;
using System.Threading.Tasks;

namespace Cyreren.Analises.Services
{
    public static class TelemetriaStorage
    {
        static Telemetria _telemetria;
        static readonly string _versao = (Assembly.GetEntryAssembly() ?? Assembly.GetExecutingAssembly()).GetName().Version.ToString();

        public static async Task RegistrarEventoAsync(string descricao)
        {
            Telemetria telemetria = await GetTelemetriaAsync();
            telemetria.RegistrarEvento(descricao, _versao);
        }

        public static async Task RegistrarErroAsync(string descricao)
        {
            Telemetria telemetria = await GetTelemetriaAsync();
            telemetria.RegistrarErro(descricao, _versao);
        }

        public static async Task RegistrarAberturaAsync()
        {
            var telemetria = await GetTelemetriaAsync();
            telemetria.RegistrarInicio(_versao);
        }

        public static async Task RegistrarEncerramentoAsync()
        {
            var telemetria = await GetTelemetriaAsync();
            telemetria.RegistrarEncerramento(_versao);
        }

        public static async Task<Telemetria> GetTelemetriaAsync()
        {
            if (_telemetria == null)
            {
                // Created on a thread-pool thread so the constructor does not run on the caller's
                // thread; the instance is then reused by every later call.
                _telemetria = await Task.Run(() => new Telemetria(PastasPadrao.GetPastaAnalises()));
            }

            return _telemetria;
        }
    }
}
