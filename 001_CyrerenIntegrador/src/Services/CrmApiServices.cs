/*
 * Looks up the numeric customer ID for a licence key through the CRM API and maps HTTP failures to
 * messages shown to the user.
 */
using Newtonsoft.Json;
using Cyreren.Integrador.Configurations;
using System;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;

namespace Cyreren.Integrador.Services
{
    public static class CrmApiServices
    {
        public async static Task<int> GetIdFromKeyLicenceAsync(string key)
        {
            // Blank keys are rejected before any request is made.
            if (string.IsNullOrWhiteSpace(key))
            {
                throw new Exception("Chave obrigatória");
            }

            using var http = new HttpClient();

            var url = $"{Parameters.CRM_API_BASE_URL}/clientes/licenca/{key}";

            var response = await http.GetAsync(new Uri(url));

            // Only a 200 response continues. A 404 means no customer exists for the key, and any
            // other status, including other 2xx codes, produces a try-again message.
            ValidateResponse(response);

            var content = await response.Content.ReadAsStringAsync();

            var clienteResponse = JsonConvert.DeserializeObject<ClienteResponse>(content);

            // Only the ID field of the JSON body is read; the deserializer ignores any other
            // fields.
            return clienteResponse.ID;
        }

        static void ValidateResponse(HttpResponseMessage response)
        {
            if (response == null)
            {
                throw new ArgumentNullException(nameof(response));
            }

            if (response.StatusCode == HttpStatusCode.NotFound)
            {
                throw new Exception("Cliente não encontrado para esta licença.");
            }

            if (response.StatusCode != HttpStatusCode.OK)
            {
                throw new Exception("Não foi possível validar a licença. Tenta novamente mais tarde.");
            }
        }
    }
}
