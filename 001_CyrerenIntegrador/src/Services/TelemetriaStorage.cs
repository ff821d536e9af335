/*
 * Wraps one shared telemetry recorder, built with the integrator folder, that stamps every event,
 * error, start and shutdown with the running assembly version. Sending happens only when a token
 * is given.
 */
using Cyreren.Core.Helpers;
using Cyreren.Core.Licenciamento;
using Cyreren.Core.Telemetria;
using System.Reflection;
using System.Threading.Tasks;

namespace Cyreren.Integrador.Services
{
    public static class TelemetriaStorage
    {
        /// <summary>
        /// Both fields are initialised once, on first use of the class, and shared by every call.
        /// </summary>
        private static Telemetria _telemetria = new Telemetria(PastasPadrao.GetPastaIntegrador());
        private static string _versao = Assembly.GetExecutingAssembly().GetName().Version.ToString();
        public static void RegistrarEvento(string descricao)
        {
            _telemetria.RegistrarEvento(descricao, _versao);
        }
        public static void RegistrarErro(string descricao)
        {
            _telemetria.RegistrarErro(descricao, _versao);
        }
        public static void RegistrarInicio()
        {
            _telemetria.RegistrarInicio(_versao);
        }
        public static void RegistrarEncerramento()
        {
            _telemetria.RegistrarEncerramento(_versao);
        }

        public static async Task EnviaTelemetriaAsync(string token)
        {
            // Without a token nothing is sent and the method returns at once.
            if (string.IsNullOrEmpty(token))
            {
                return;
            }

            await _telemetria.EnviarAsync(eSistema.Integrador, token);
        }
    }
}
