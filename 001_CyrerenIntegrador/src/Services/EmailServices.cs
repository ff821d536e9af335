/*
 * Sends e-mail requests through HTTP APIs. Two integration-error notices are posted as JSON to the
 * online-maps address, and an access-data message is posted to the CRM API with a bearer token.
 * Each call creates and disposes its own HttpClient, and the member names of the anonymous objects
 * become the JSON field names.
 */
using Newtonsoft.Json;
using Cyreren.Core.Helpers;
using Cyreren.Core.Services;
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace Cyreren.Integrador.Services
{
    public static class EmailServices
    {
        /// <summary>
        /// Represents one failed line in an error report; it is serialized with the property names
        /// Descricao, Linha and Conteudo.
        /// </summary>
        public class ErroIntegracaoEmail
        {
            public ErroIntegracaoEmail(string descricao, int linha, string conteudo)
            {
                Descricao = descricao;
                Linha = linha;
                Conteudo = conteudo;
            }

            public string Descricao { get; set; }
            public int Linha { get; set; }
            public string Conteudo { get; set; }
        }

        /// <summary>
        /// This address is resolved once, when the class is first used, and both error-notice
        /// methods share it.
        /// </summary>
        private static string URL_API_ONLINEMAPS = Cyreren.Core.Helpers.Enderecos.Resolve("https://online-maps-api.example");

        private static void SegurancaDoAzure()
        {
            // The OR adds TLS 1.1 and 1.2 to whatever protocols are already enabled. The setting
            // is process-wide, so it also affects every later connection in the process.
            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
        }

        public async static Task EmailErroIntegracaoGeral(string emailDestinatario, string nomeArquivoDados, string nomeBancoDados, string descricaoErro, string chaveLicenca)
        {
            using var http = new HttpClient();

            SegurancaDoAzure();

            var json = JsonConvert.SerializeObject(new {
                chaveLicenca,
                emailDestinatario,
                nomeArquivoDados,
                nomeBancoDados,
                descricaoErro
            });

            var content = new StringContent(json, Encoding.UTF8, "application/json");
            var url = $"{URL_API_ONLINEMAPS}/email/errointegracaogeral";

            // The response is awaited, but its status is not checked, so a rejected request does
            // not raise an exception here.
            await http.PostAsync(url, content);
        }

        public async static Task EmailErroIntegracaoDados(string emailDestinatario, string nomeArquivoDados, string nomeBancoDados, IList<ErroIntegracaoEmail> erros, string chaveLicenca)
        {
            using var http = new HttpClient();

            SegurancaDoAzure();

            var json = JsonConvert.SerializeObject(new {
                chaveLicenca,
                emailDestinatario,
                nomeArquivoDados,
                nomeBancoDados,
                erros
            });

            var content = new StringContent(json, Encoding.UTF8, "application/json");
            var url = $"{URL_API_ONLINEMAPS}/email/errointegracaodados";

            await http.PostAsync(url, content);
        }

        public async static Task EnviaEmailDadosAcessoAsync(string emailDestinatario, string senha, string nome, string token)
        {
            // The URL below is relative, so it depends on the client from CRMServices.GetApi
            // having a base address.
            using var http = CRMServices.GetApi();
            http.DefaultRequestHeaders.Add("Authorization", "Bearer " + token);

            var url = $"v2/clientes/usuarios/EmailDadosAcesso";
            var json = JsonConvert.SerializeObject(new {
                nome,
                emailDestinatario,
                senha
            });

            var response = await http.PostAsync(url, new StringContent(json, Encoding.UTF8, "application/json"));
            if (!response.IsSuccessStatusCode)
            {
                // The error body is read synchronously through .Result and appended to the
                // message.
                throw new Exception("Erro ao enviar email: " + response.Content.ReadAsStringAsync().Result);
            }
        }
    }
}
