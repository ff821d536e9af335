using Newtonsoft.Json;
using System;
using System.Net.Http;
using System.Threading.Tasks;

namespace Cyreren.Core.Helpers
{
    /// <summary>
    /// Classe para retorno de JSON
    /// </summary>
    public class Json
    {
        /// <summary>
        /// Realiza a chamada em uma URL e recupera o formato de retorno json
        /// </summary>
        /// <param name="url">URL da consulta do json</param>
        /// <returns>Conteúdo json retornado</returns>
        public async static Task<string> retornaJsonDeUrlAsync(string url)
        {
            using (var client = new HttpClient())
            {
                System.Net.ServicePointManager.SecurityProtocol |= System.Net.SecurityProtocolType.Tls11 | System.Net.SecurityProtocolType.Tls12;

                using (HttpResponseMessage response = await client.GetAsync(url))
                {
                    // The error body is used as the exception message, so callers see the server's
                    // text.
                    if (!response.IsSuccessStatusCode)
                        throw new Exception(await response.Content.ReadAsStringAsync());

                    using (HttpContent content = response.Content)
                        return await content.ReadAsStringAsync();
                }
            }
        }
    }
}
