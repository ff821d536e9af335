/*
 * Sends a map by e-mail through an HTTP service. The constructor stores the map's name, online
 * link, expiry, period and filters. EnviarEmailAsync checks those fields and the sender and
 * recipient arguments, packs everything into a MailMapObject, serializes it to JSON and posts it
 * to URL_API. Nothing is sent unless every check passes, and a non-success response is turned into
 * an exception.
 */
using ValraRen.Configuration;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace ValraRen.Services.MailService
{
    public class MapMailSender : IMailSender
    {
        /// <summary>
        /// Being static readonly, this is resolved once, when the class is first used, and every
        /// send from any instance posts to it.
        /// </summary>
        private static readonly string URL_API = Settings.Endereco("https://maps-service.example/email/mapa");

        private readonly string _nomeMapa;
        private readonly string _linkMapaOnline;
        private readonly DateTime _validadeMapa;
        private readonly DateOnly _periodoInicial;
        private readonly DateOnly _periodoFinal;
        private readonly Dictionary<string, string[]> _filtros;

        public MapMailSender(string nomeMapa, string linkMapaOnline, DateTime validadeMapa, DateOnly periodoInicial, DateOnly periodoFinal, Dictionary<string, string[]> filtros)
        {
            _nomeMapa = nomeMapa;
            _linkMapaOnline = linkMapaOnline;
            _validadeMapa = validadeMapa;

            _periodoInicial = periodoInicial;
            _periodoFinal = periodoFinal;

            _filtros = filtros;
        }

        public async Task EnviarEmailAsync(string nomeRemetente, string emailRemetente, string[] emailsDestinatarios, string observacoes)
        {
            // The stored map fields are checked first, then the call arguments, and the first
            // blank value throws before any JSON is built or any request is made. observacoes is
            // not checked, so it may go out null or empty.
            if (string.IsNullOrWhiteSpace(_linkMapaOnline))
            {
                throw new ArgumentException("Link do mapa online obrigatório", nameof(_linkMapaOnline));
            }

            if (string.IsNullOrWhiteSpace(_nomeMapa))
            {
                throw new ArgumentException("Nome do mapa obrigatório", nameof(_nomeMapa));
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

            // Both dates use the current culture's short date format and are joined with " à ", so
            // the period text sent depends on the culture the process runs under.
            var periodo = _periodoInicial.ToShortDateString() + " à " + _periodoFinal.ToShortDateString();

            // The expiry is reduced to a short date string too, so its time of day is not sent.
            var objetoJson = JsonConvert.SerializeObject(new MailMapObject(_linkMapaOnline, _validadeMapa.ToShortDateString(), _nomeMapa, nomeRemetente, emailRemetente, emailsDestinatarios, observacoes, periodo, _filtros));

            using (var http = new HttpClient())
            {
                // Adds TLS 1.1 and 1.2 to the process-wide allowed protocols before the request.
                // The OR keeps any flags already set.
                SegurancaAzure();

                var response = await http.PostAsync(URL_API, new StringContent(objetoJson, Encoding.UTF8, "application/json"));

                // Any 2xx status counts as success. Other statuses throw with the response's
                // reason phrase as the message.
                if (!response.IsSuccessStatusCode)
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
