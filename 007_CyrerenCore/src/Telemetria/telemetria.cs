/*
 * Collects telemetry events in memory and ships them to the CRM telemetry endpoint, using
 * BackupTelemetria as a file buffer between runs. The Registrar methods add timestamped events to
 * the in-memory list, and SalvaBackup and Dispose append that list to the backup file. EnviarAsync
 * appends the list, reads back everything stored and posts it in one request, then clears the list
 * and deletes the file. Most public methods wrap their work in try/catch and write failures to the
 * console; GetTelemetriasAsync lets its exceptions propagate.
 */
using Newtonsoft.Json;
using Cyreren.Core.Licenciamento;
using Cyreren.Core.Services;
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace Cyreren.Core.Telemetria
{
    public class Telemetria : IDisposable
    {
        private string _urlApiTelemetria;
        /// <summary>
        /// Events recorded since the last send or backup, shared by the Registrar methods,
        /// SalvaBackup, EnviarAsync and Dispose.
        /// </summary>
        private List<TelemetriaEvento> _eventos = new List<TelemetriaEvento>();

        public Telemetria(string pastaTemporaria)
        {
            // The telemetry URL is absolute, so it works both with the plain client in
            // GetTelemetriasAsync and with the CRMServices client.
            _urlApiTelemetria = Helpers.Enderecos.Resolve("https://crm-api.example/v2/telemetrias");
        }

        public void RegistrarInicio(string versao)
        {
            try
            {
                AdicionarEvento(eTipoEvento.Abertura, versao);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Erro: " + ex.Message);
            }
        }

        public void RegistrarEncerramento(string versao)
        {
            try
            {
                AdicionarEvento(eTipoEvento.Encerramento, versao);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Erro: " + ex.Message);
            }
        }

        public void RegistrarEvento(string descricao, string versao)
        {
            try
            {
                AdicionarEvento(eTipoEvento.Evento, versao, descricao);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Erro: " + ex.Message);
            }
        }

        public void RegistrarErro(string descricao, string versao)
        {
            try
            {
                AdicionarEvento(eTipoEvento.Erro, versao, descricao);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Erro: " + ex.Message);
            }
        }

        private void AdicionarEvento(eTipoEvento tipo, string versao, string descricao = "")
        {
            try
            {
                // Times are stored in UTC; opening and closing events carry an empty description.
                var evento = new TelemetriaEvento
                {
                    Data = DateTime.UtcNow,
                    Descricao = descricao,
                    TipoEvento = tipo,
                    Versao = versao
                };

                _eventos.Add(evento);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Erro: " + ex.Message);
            }
        }

        public void SalvaBackup()
        {
            BackupTelemetria.Adicionar(_eventos);
            // The list is cleared after being written so that a later backup or send does not
            // append the same events again.
            _eventos.Clear();
        }

        public async Task EnviarAsync(eSistema sistema, string token)
        {
            try
            {
                // Flushing the list first makes the backup file the single source, so events left
                // from earlier runs are sent together with this session's.
                BackupTelemetria.Adicionar(_eventos);
                var lstCache = BackupTelemetria.GetEventos();
                await EnviaDadosAsync(lstCache, sistema, token);
                _eventos.Clear();
                BackupTelemetria.ExcluiBackup();
            }
            catch (Exception ex)
            {
                Console.WriteLine("Erro: " + ex.Message);
            }
        }

        public async Task<IEnumerable<TelemetriaRetorno>> GetTelemetriasAsync(string guidUsuario)
        {
            using (var http = new HttpClient())
            {
                ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                // The user GUID is escaped for the query string ("a b" becomes "a%20b"), and this
                // request carries no Authorization header.
                var url = _urlApiTelemetria + "?guidUsuario=" + Uri.EscapeDataString(guidUsuario);
                var response = await http.GetAsync(url);
                var strRetorno = await response.Content.ReadAsStringAsync();
                var lstDados = JsonConvert.DeserializeObject<IEnumerable<TelemetriaRetorno>>(strRetorno);
                return lstDados;
            }
        }

        private async Task EnviaDadosAsync(List<TelemetriaEvento> eventos, eSistema sistema, string token)
        {
            try
            {
                var request = new TelemetriaRequest
                {
                    Sistema = sistema,
                    Dispositivo = new Dispositivo
                    {
                        Guid = Environment.MachineName,
                        Descricao = "Windows"
                    },
                    Eventos = eventos
                };

                var strJson = JsonConvert.SerializeObject(request);

                // GetApi supplies the bearer token and the TLS flags; its base address is not used
                // here because the URL is absolute.
                using (var http = CRMServices.GetApi(token))
                {
                    var response = await http.PostAsync(_urlApiTelemetria, new StringContent(strJson, Encoding.UTF8, "application/json"));
                    if (!response.IsSuccessStatusCode)
                    {
                        throw new Exception(response.Content.ToString());
                    }
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("Erro ao enviar telemetria: " + ex.Message);
                Console.WriteLine("URL: " + _urlApiTelemetria);
                Console.WriteLine("Detalhes: " + ex.ToString());
            }
        }

        public void Dispose()
        {
            try
            {
                // Events not yet sent or backed up are appended to the file on dispose. After
                // EnviarAsync or SalvaBackup the list is empty, so only the existing file contents
                // are written again.
                BackupTelemetria.Adicionar(_eventos);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Erro: " + ex.Message);
            }
        }
    }
}
