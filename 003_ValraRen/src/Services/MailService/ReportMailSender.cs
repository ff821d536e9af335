/*
 * Sends a report file by e-mail through an HTTP service. EnviarEmailAsync first validates its
 * inputs, then uploads the local file with AzureServices.SendFileAsync under a new GUID-based
 * .xlsx name. It then posts a MailFileObject to URL_API carrying the returned link, an expiry
 * seven days ahead, the period text and the filters. The period and filters are optional and are
 * set only by the longer constructor.
 */
using ValraRen.Configuration;
using ValraRen.Services.MapasOnline;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace ValraRen.Services.MailService
{
    public class ReportMailSender : IMailSender
    {
        private static readonly string URL_API = Settings.Endereco("https://maps-service.example/email/relatorio");

        private readonly string _nomeRelatorio;
        private readonly string _caminhoAnexo;
        /// <summary>
        /// These are nullable so the short constructor can leave them unset, and a period text is
        /// sent only when both have values.
        /// </summary>
        private readonly DateOnly? _periodoInicial;
        private readonly DateOnly? _periodoFinal;
        private readonly Dictionary<string, string[]> _filtros;

        public ReportMailSender(string nomeRelatorio, string caminhoAnexo, DateOnly periodoInicial, DateOnly periodoFinal, Dictionary<string, string[]> filtros)
        {
            _nomeRelatorio = nomeRelatorio;
            _caminhoAnexo = caminhoAnexo;

            _periodoInicial = periodoInicial;
            _periodoFinal = periodoFinal;

            _filtros = filtros;
        }

        /// <summary>
        /// Leaves both period fields and _filtros null. EnviarEmailAsync then sends an empty period
        /// string and an empty filter dictionary in their place.
        /// </summary>
        public ReportMailSender(string nomeRelatorio, string caminhoAnexo)
        {
            _nomeRelatorio = nomeRelatorio;
            _caminhoAnexo = caminhoAnexo;
        }

        public async Task EnviarEmailAsync(string nomeRemetente, string emailRemetente, string[] emailsDestinatarios, string observacoes)
        {
            // Every check runs before the upload, so invalid input never uploads a file. The
            // attachment path must be non-blank and must name a file that exists locally at call
            // time.
            if (string.IsNullOrWhiteSpace(_caminhoAnexo))
            {
                throw new ArgumentException("Anexo obrigatório", nameof(_caminhoAnexo));
            }

            if (!File.Exists(_caminhoAnexo))
            {
                throw new ArgumentException("Anexo não encontrado", nameof(_caminhoAnexo));
            }

            if (string.IsNullOrWhiteSpace(_nomeRelatorio))
            {
                throw new ArgumentException("Nome do mapa obrigatório", nameof(_nomeRelatorio));
            }

            if (string.IsNullOrWhiteSpace(nomeRemetente))
            {
                throw new ArgumentException("Nome do rementente obrigatório", nameof(nomeRemetente));
            }

            if (string.IsNullOrWhiteSpace(emailRemetente))
            {
                throw new ArgumentException("Email do rementente obrigatório", nameof(emailRemetente));
            }

            if (emailsDestinatarios == null || emailsDestinatarios.Length == 0)
            {
                throw new ArgumentException("Email de destinatário obrigatório", nameof(emailsDestinatarios));
            }

            // The uploaded name is always a fresh GUID plus ".xlsx", whatever the local file's own
            // extension is. The string this returns is sent as the file link in the e-mail
            // payload.
            string linkArquivo = await AzureServices.SendFileAsync(_caminhoAnexo, Guid.NewGuid().ToString() + ".xlsx");

            // If either date is missing, the period is an empty string. This is the case for a
            // sender built with the two-argument constructor. With both dates present, the result
            // is "<start> à <end>" in the current culture's short date format.
            var periodo = _periodoInicial.HasValue && _periodoFinal.HasValue ? _periodoInicial.Value.ToShortDateString() + " à " + _periodoFinal.Value.ToShortDateString() : "";
            // The expiry is seven days after the local date of sending, and it is sent as a
            // culture-formatted short date.
            var validade = DateTime.Today.AddDays(7);

            var objetoJson = JsonConvert.SerializeObject(new MailFileObject(
                nomeRemetente,
                emailRemetente,
                emailsDestinatarios,
                _nomeRelatorio,
                linkArquivo,
                validade.ToShortDateString(),
                observacoes,
                periodo,
                _filtros == null ? new Dictionary<string, string[]>() : _filtros)
            );

            using (var http = new HttpClient())
            {
                SegurancaAzure();

                var response = await http.PostAsync(URL_API, new StringContent(objetoJson, Encoding.UTF8, "application/json"));

                // Only status 200 counts as success here, so 201 or 204 also throw, with the
                // reason phrase as the message.
                if (response.StatusCode != HttpStatusCode.OK)
                {
                    throw new Exception(response.ReasonPhrase);
                }
            }
        }

        private void SegurancaAzure()
        {
            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
        }
    }
}
