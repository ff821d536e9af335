/*
 * Geocodes customers through the Google Geocoding API and stores the outcome on each customer.
 * GeocodeAndSaveClientesAsync gets the API key from LicencaServices and calls
 * GetGeolocalizacaoAsync once per customer. It then reports the number of requests to
 * LicencaServices and saves all the customers. GetResultadoMaisPreciso ranks the results of one
 * response.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using Cyreren.Core.Helpers;
using Cyreren.Integrador.DataModel;
using Cyreren.Integrador.Services.GoogleGeocoding;
using Newtonsoft.Json;
using Serilog;

namespace Cyreren.Integrador.Services
{
    /// <summary>
    /// Customer addresses to coordinates through the Google Geocoding API, with the key and the
    /// daily quota given by the CRM.
    /// </summary>
    public static class GeocodingServices
    {
        private const string URL_GOOGLE_GEOCODING = "https://maps.googleapis.com/maps/api/geocode/json";

        public static async Task<GoogleGeoCodeResponse> GetGeolocalizacaoAsync(string endereco, string cidade, string estado, string googleKey)
        {
            // Blank parts are dropped before joining, and "Brasil" is always appended. For
            // example, endereco "Rua A, 10", cidade null and estado "SP" give "Rua A, 10, SP,
            // Brasil".
            var endereco_completo = string.Join(", ", new[] { endereco, cidade, estado, "Brasil" }.Where(x => !string.IsNullOrWhiteSpace(x)));
            // The address and the key are each URL-encoded, and the base URL passes through
            // Enderecos.Resolve first.
            var url = $"{Enderecos.Resolve(URL_GOOGLE_GEOCODING)}?address={WebUtility.UrlEncode(endereco_completo)}&key={WebUtility.UrlEncode(googleKey)}&language=pt-BR";

            // A new HttpClient is made for each call and disposed afterwards. GetStringAsync
            // throws on a non-success HTTP status.
            using (var http = new HttpClient())
            {
                var json = await http.GetStringAsync(url);
                return JsonConvert.DeserializeObject<GoogleGeoCodeResponse>(json);
            }
        }

        /// <summary>
        /// Among the results in Brazil, a ROOFTOP one first; null when there is none.
        /// </summary>
        public static Result GetResultadoMaisPreciso(Result[] resultados)
        {
            // A null array gives null, and an empty or all-filtered array also gives null through
            // FirstOrDefault.
            if (resultados == null)
                return null;

            // A result is kept only when its address components include a "country" entry and
            // EhBrasil is true. OrderBy is stable, so ROOFTOP results come first and the rest keep
            // the API's order. For example, [APPROXIMATE, ROOFTOP] returns the second result.
            return resultados.Where(x => x.address_components != null && x.address_components.Any(a => a.types.Contains("country")) && x.EhBrasil())
                             .OrderBy(x => x.geometry?.location_type == "ROOFTOP" ? 0 : 1)
                             .FirstOrDefault();
        }

        /// <summary>
        /// Geocodes each customer, records the attempt on it, consumes one unit of quota per
        /// request and saves the customers.
        /// </summary>
        public static async Task GeocodeAndSaveClientesAsync(IList<Cliente> clientes, string stringConexao, string chaveLicenca)
        {
            // Returns before the key is fetched, so no quota is consumed and nothing is saved.
            if (clientes == null || clientes.Count == 0)
                return;

            var googleKey = await LicencaServices.GetChaveGoogle(chaveLicenca);
            var consultas = 0;

            foreach (var cliente in clientes)
            {
                try
                {
                    var cidade = cliente.GetCidade(stringConexao);
                    var estado = cliente.GetEstado(stringConexao);
                    var resposta = await GetGeolocalizacaoAsync(cliente.Endereco, cidade?.Nome, estado?.Nome, googleKey);
                    // Incremented only after a response arrives, so a request that throws is not
                    // counted. A request whose result SetLocalizacao then fails to apply is still
                    // counted.
                    consultas++;
                    cliente.SetLocalizacao(resposta);
                }
                catch (Exception ex)
                {
                    Log.Warning(ex, "[Geolocalização online]: Erro no cliente {0}", cliente.CnpjTotal);
                    // A failure on one customer is logged, the customer is marked NaoEncontrado
                    // with the current time, and the loop continues.
                    cliente.SetLocalizacao(DateTime.Now, eStatusLocalizacao.NaoEncontrado);
                }
            }

            // Quota is consumed once for the whole batch, before saving. If this call throws, none
            // of the customers are saved.
            await LicencaServices.ConsomeGeolocalizacoesAsync(consultas, chaveLicenca);
            // Saves every customer in the list, including those marked NaoEncontrado.
            await new Cliente().SaveAllAsync(clientes, stringConexao);
        }
    }
}
