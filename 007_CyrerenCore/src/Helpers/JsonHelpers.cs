/*
 * Fetches text over HTTP GET and can deserialize it with Newtonsoft.Json. GetObjectFromUrlAsync
 * builds on GetJsonFromUrlAsync, which opens a new HttpClient for each call.
 */
using System;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;

namespace Cyreren.Core.Helpers
{
    public static class JsonHelpers
    {
        public static async Task<T> GetObjectFromUrlAsync<T>(string url)
        {
            var json = await GetJsonFromUrlAsync(url);

            // A null body returns default(T) without calling the deserializer.
            if (json == null)
                return default(T);

            return Newtonsoft.Json.JsonConvert.DeserializeObject<T>(json);
        }

        public static async Task<string> GetJsonFromUrlAsync(string url)
        {
            using (var client = new HttpClient())
            {
                // The |= adds TLS 1.1 and 1.2 to the process-wide protocol set and keeps any
                // protocols already enabled.
                ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
                using (var response = await client.GetAsync(url))
                {
                    // A non-success status throws a plain Exception whose message is the response
                    // body.
                    if (!response.IsSuccessStatusCode)
                        throw new Exception(await response.Content.ReadAsStringAsync());

                    using (var content = response.Content)
                        return await content.ReadAsStringAsync();
                }
            }
        }
    }
}
