/*
 * Adds HttpClient shortcuts that POST a UTF-8 application/json body. One serialises an object with
 * Json.NET, the other sends a ready-made JSON string unchanged. Neither checks the response
 * status.
 */
using System.Net.Http;
using System.Threading.Tasks;
using Newtonsoft.Json;
using System.Text;

namespace Cyreren.Core.Helpers
{
    public static class HttpClientExtensions
    {
        public async static Task<HttpResponseMessage> PostObjectAsync(this HttpClient http, string requestUri, object body)
        {
            string json = JsonConvert.SerializeObject(body);
            return await http.PostAsync(requestUri, new StringContent(json, Encoding.UTF8, "application/json"));
        }

        public async static Task<HttpResponseMessage> PostJsonAsync(this HttpClient http, string requestUri, string json)
        {
            return await http.PostAsync(requestUri, new StringContent(json, Encoding.UTF8, "application/json"));
        }
    }
}
