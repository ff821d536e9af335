/*
 * Publishes a list of locatable items as an online map. Subclasses supply the item source and two
 * URL builders, and CreateOnlineMapAsync runs item loading, the POST and URL building in that
 * order, returning the map link built from the service's reply.
 */
using ValraRen.Model;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;

namespace ValraRen.Services.MapasOnline
{
    public abstract class MapSharingBase
    {
        public abstract Func<Task<IEnumerable<ILocalizavel>>> GetItems { get; }

        public abstract string PostUrl(string guidCliente);

        public abstract string GetUrl(string guidMap);

        /// <summary>
        /// Checks the delegate, runs it once and copies the result into a list, and refuses an
        /// empty list. It then posts the list's JSON to PostUrl(guidCliente), requires exactly
        /// status 200, and passes the raw response body to GetUrl. Any other status throws with the
        /// reason phrase.
        /// </summary>
        public async Task<string> CreateOnlineMapAsync(string guidCliente)
        {
            ValidarGetItems();

            var items = (await GetItems()).ToList();

            if (items.Count == 0)
            {
                throw new Exception("Não é possível publicar um mapa vazio.");
            }

            using (var http = new HttpClient())
            {
                SegurancaAzure();

                var item = new StringContent(JsonConvert.SerializeObject(items), Encoding.UTF8, "application/json");

                string url = PostUrl(guidCliente);

                HttpResponseMessage response = await http.PostAsync(url, item);

                if (response.StatusCode != HttpStatusCode.OK)
                {
                    throw new Exception(response.ReasonPhrase);
                }

                var ret = await response.Content.ReadAsStringAsync();

                return GetUrl(ret);
            }
        }

        private void SegurancaAzure()
        {
            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
        }

        /// <summary>
        /// Runs before the delegate is invoked, so a subclass that yields a null delegate fails
        /// with an ArgumentException instead of a NullReferenceException.
        /// </summary>
        private void ValidarGetItems()
        {
            if (GetItems == null)
            {
                throw new ArgumentException($"Função {nameof(GetItems)} não pode ser vazia", nameof(GetItems));
            }
        }
    }
}
