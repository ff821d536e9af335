#pragma warning disable IDE1006 // Destravando a regra do Naming para poder utilizar as propriedades da Class GeoCodeResponse em camelCase
using Newtonsoft.Json;
using ValraRen.Configuration;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services.GooglePlaceServices;
using ValraRen.VirtualDatabase.DataModel;
using Serilog;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
#pragma warning restore IDE1006 // Destravando a regra do Naming para poder utilizar as propriedades da Class GeoCodeResponse em camelCase


namespace ValraRen.Services.GooglePlaceService
{
    public static class GooglePlaceServices
    {
        public static Uri GetPhotoUrl(double maxWidth, string googleKey, string photoReference)
        {
            UrlFactory FactoryUrlPhoto = new UrlFactory(new(Settings.Endereco("https://maps.googleapis.com/maps/api/place/photo")));
            FactoryUrlPhoto.AddParameter("maxwidth", maxWidth.ToString());
            FactoryUrlPhoto.AddParameter("key", googleKey);
            FactoryUrlPhoto.AddParameter("photoreference", photoReference);

            return FactoryUrlPhoto.GetFullUrl();
        }

        /// <summary>
        /// Pesquisa as informações de um cliente na API do Google utilizando sua localização(Lat e Log) e razão social.
        /// </summary>
        /// <param name="cliente"></param>
        /// <param name="cidade"></param>
        /// <param name="estado"></param>
        /// <param name="googleKey"></param>
        /// <param name="options"></param>
        /// <returns>Retorna o objeto GooglePlaceResult.</returns>
        public async static Task<GooglePlaceResult> GetCustomerDetailsAsync(Cliente cliente, string cidade, string estado, string googleKey, string sessionToken, CancellationToken ct, GetCustomerDetailsOptions options, bool complete = true)
        {
            ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(cliente, googleKey);

            Log.Information($"[Google Place]: Pesquisando cliente '{cliente.Nome}'...");

            // A cached null result still counts as searched, so a customer with no place found is
            // not queried again; only an entry holding just a PlaceID falls through to a new
            // lookup.
            var cache = GetItem(cliente.ID);
            if (cache != null && cache.PlaceDetailsPesquisado)
            {
                Log.Information("[Google Place]: Cliente encontrado no cache");

                return cache.PlaceDetails;
            }

            //Verifica se deve esperar o tempo de espera antes de procurar nos serviços do Google.
            if (options.WaitMillisecondsBeforeCallAPI > 0)
            {
                await Task.Delay(options.WaitMillisecondsBeforeCallAPI, ct);
            }

            ct.ThrowIfCancellationRequested();

            // Verifica se tem o id do local do cliente na API do Google
            string? googlePlaceID = null;

            // A customer needs both coordinates, neither "0" nor empty, before any place id is
            // sought; otherwise the result stays null and the customer is cached as searched with
            // no details.
            if (cliente.Latitude != "0" && cliente.Latitude != "")
            {
                if (cliente.Longitude != "0" && cliente.Longitude != "")
                {
                    googlePlaceID = GetPlaceID(cliente.ID);

                    ct.ThrowIfCancellationRequested();

                    //Se o PlaceID do cliente não estiver no cache, realiza a pesquisa na API para encontrar a informação
                    if (googlePlaceID == null)
                    {
                        // Coordinates may be stored with a comma decimal separator, so commas
                        // become dots and are parsed with the invariant culture; "-23,55" becomes
                        // -23.55f.
                        googlePlaceID = await GetPlaceIDFromAPI(new()
                        {
                            NomeCliente = cliente.Nome,
                            Cidade = cidade,
                            Estado = estado,
                            Cnpj = cliente.CnpjTotal,
                            Endereco = cliente.Endereco,
                            Latitude = Convert.ToSingle(cliente.Latitude.Replace(",", "."), CultureInfo.InvariantCulture),
                            Longitude = Convert.ToSingle(cliente.Longitude.Replace(",", "."), CultureInfo.InvariantCulture),
                        }, googleKey, sessionToken, ct);

                        //Adicionar o ID do Place no cache somente quando houver retorno da API
                        if (googlePlaceID != null)
                        {
                            AddPlaceID(cliente.ID, googlePlaceID);
                        }
                    }
                }
            }

            // An empty or whitespace id is treated like no id, and the customer is cached as
            // searched with null details.
            if (string.IsNullOrWhiteSpace(googlePlaceID))
            {
                AddPlaceDetails(cliente.ID, null);
                return null;
            }

            Uri url = GetPlaceDetailsUrl(googlePlaceID, googleKey, complete);
            using var http = new HttpClient();

            #region Call API

            // The status code is not checked here, so an error body still goes to deserialization.
            // This request takes no cancellation token, so ct only applies to the earlier steps.
            string? response = await (await http.GetAsync(url)).Content.ReadAsStringAsync();

            if (response == null)
            {
                AddPlaceDetails(cliente.ID, null);
                return null;
            }

            GooglePlaceResponse? googlePlace = System.Text.Json.JsonSerializer.Deserialize<GooglePlaceResponse>(response);

            if (googlePlace == null || googlePlace.result == null)
            {
                AddPlaceDetails(cliente.ID, null);
                return null;
            }

            // The result property can be null, for instance when the response reports a status
            // without a result; that case is cached above as searched with null details.
            GooglePlaceResponseResult Results = googlePlace.result;

            #endregion

            var result = new GooglePlaceResult()
            {
                Nome = Results.name,
                Endereco = Results.formatted_address,
                AbertoAgora = Results.opening_hours?.open_now,
                HorariosFuncionamento = Results.opening_hours?.weekday_text,
                Telefone = Results.formatted_phone_number,
                WebsiteURL = Results.website,
                GoogleMapsURL = Results.url,
                PhotoID = Results.photos?.FirstOrDefault()?.photo_reference,
                Cidade = GetComponent(Results.address_components, new string[] { "administrative_area_level_2", "political" }, useShortName: false),
                Estado = GetComponent(Results.address_components, new string[] { "administrative_area_level_1", "political" }, useShortName: true)
            };

            // A pesquisa será adicionada no cache independente do retorno ter sucesso ou não
            AddPlaceDetails(cliente.ID, result);

            Log.Information($"[Google Place]: Cliente {cliente.Nome} na API do Google");

            return result;
        }

        public async static Task<string?> GetPlaceIDFromAPI(GooglePlaceClienteRequest request, string googleKey, string token, CancellationToken ct)
        {
            ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(request, googleKey, token);

            using var http = new HttpClient();

            // This adds TLS 1.1 and 1.2 to the process-wide protocol setting, which affects every
            // later connection made in the process, not only this one.
            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;
            http.DefaultRequestHeaders.Add("Authorization", $"Bearer {token}");

            #region Call API

            // The backend resolves the place id from the name, document number, address and
            // coordinates and returns it with the stored request data.
            var url = $"{Settings.API_URL}/googleplacecliente/";

            var content = new StringContent(JsonConvert.SerializeObject(request), Encoding.UTF8, "application/json");

            var response = await http.PostAsync(url, content, ct);

            // Any non-success status is reported as null, and the caller cannot tell it apart from
            // "not found".
            if (!response.IsSuccessStatusCode)
            {
                return null;
            }

            string apiResponse = await response.Content.ReadAsStringAsync();

            GooglePlaceClienteResponse? placeResponse = JsonConvert.DeserializeObject<GooglePlaceClienteResponse?>(apiResponse);

            if (placeResponse == null)
            {
                return null;
            }

            return placeResponse.Value.GooglePlaceID;

            #endregion
        }



        #region Helpers

        /// <summary>
        /// Declaração da Classe do tipo List que é responsavel por armazenar as informações do Place dos clientes.
        /// </summary>
        private readonly static List<GooglePlaceCacheItem> _cache = new();

        /// <summary>
        /// Obtém o item de cache correspondente ao cliente informado através do ID.
        /// </summary>
        /// <param name="clienteID">ID do cliente.</param>
        /// <returns>Item de cache do cliente.</returns>
        /// <exception cref="ArgumentNullException">Lançada quando o <paramref name="clienteID"/> é igual a 0.</exception>
        internal static GooglePlaceCacheItem GetItem(int clienteID)
        {
            // ID 0 is rejected as an invalid customer; the exception type reports a null argument
            // even though the value is an int.
            if (clienteID == 0)
            {
                throw new ArgumentNullException(nameof(clienteID));
            }

            return _cache.Find(cache => cache.ClienteID == clienteID);
        }

        /// <summary>
        /// Adiciona ou atualiza as informações de detalhes do local no cache.
        /// </summary>
        /// <param name="clienteID">ID do cliente.</param>
        /// <param name="details">Detalhes do local do cliente.</param>
        internal static void AddPlaceDetails(int clienteID, GooglePlaceResult details)
        {
            // Verificar se já existe um item com o mesmo clienteID
            int existingIndex = _cache.FindIndex(x => x.ClienteID == clienteID);

            if (existingIndex != -1)
            {
                _cache[existingIndex].PlaceDetails = details;
                // Setting the flag even when details is null is what keeps a failed lookup from
                // being retried.
                _cache[existingIndex].PlaceDetailsPesquisado = true;
                return;
            }
            _cache.Add(new()
            {
                ClienteID = clienteID,
                PlaceDetails = details,
                PlaceDetailsPesquisado = true,
            });
        }

        /// <summary>
        /// Obtém o ID do local correspondente ao cliente informado através do ID.
        /// </summary>
        /// <param name="clienteID">ID do cliente.</param>
        /// <returns>ID do local do cliente.</returns>
        /// <exception cref="ArgumentNullException">Lançada quando o <paramref name="clienteID"/> é igual a 0.</exception>
        internal static string GetPlaceID(int clienteID)
        {
            if (clienteID == 0)
            {
                throw new ArgumentNullException(nameof(clienteID));
            }

            return _cache.Find(cache => cache.ClienteID == clienteID)?.PlaceID;
        }

        /// <summary>
        /// Adiciona ou atualiza o ID do local no cache.
        /// </summary>
        /// <param name="clienteID">ID do cliente.</param>
        /// <param name="placeID">ID do local do cliente.</param>
        internal static void AddPlaceID(int clienteID, string placeID)
        {
            // Verificar se já existe um item com o mesmo clienteID
            int existingIndex = _cache.FindIndex(x => x.ClienteID == clienteID);

            if (existingIndex != -1)
            {
                _cache[existingIndex].PlaceID = placeID;
                return;
            }

            // An entry created here keeps PlaceDetailsPesquisado false, so GetCustomerDetailsAsync
            // still fetches the details and then reuses this cached id.
            _cache.Add(new()
            {
                ClienteID = clienteID,
                PlaceID = placeID,
            });
        }

        /// <summary>
        /// Monta a URL de pesquisa dos detalhes do local na API do Google.
        /// </summary>
        /// <param name="googlePlaceID">ID do local do cliente.</param>
        /// <param name="googleKey">Chave da API do Google.</param>
        /// <param name="complete">Indica se a foto do local também deve ser pesquisada.</param>
        /// <returns>URL da pesquisa dos detalhes do local.</returns>
        internal static Uri GetPlaceDetailsUrl(string googlePlaceID, string googleKey, bool complete)
        {
            // The only difference between the two lists is photo/photo_reference. Without it
            // PhotoID stays null, and the photo URL cannot be built.
            string fields = complete
                ? "formatted_address,business_status,name,url,formatted_phone_number,opening_hours,website,address_components,photo/photo_reference"
                : "business_status,formatted_address,name,formatted_phone_number,url,opening_hours,website,address_components";

            UrlFactory FactoryUrlDetails = new UrlFactory(new(Settings.Endereco("https://maps.googleapis.com/maps/api/place/details/json")));
            FactoryUrlDetails.AddParameter("key", googleKey);
            FactoryUrlDetails.AddParameter("place_id", googlePlaceID);
            // Names and addresses come back localized to Brazilian Portuguese.
            FactoryUrlDetails.AddParameter("language", "pt-BR");
            FactoryUrlDetails.AddParameter("fields", fields);

            return FactoryUrlDetails.GetFullUrl();
        }

        internal static string GetComponent(Model.GeoCodeResponse.address_component[] address_Components, string[] types, bool useShortName)
        {
            if (address_Components == null || address_Components.Length == 0)
            {
                return "";
            }

            // A component matches when every one of its types is in the requested set. A component
            // with an empty types array also matches, because All is true over an empty sequence.
            var component = address_Components.FirstOrDefault(a => a.types.All(type => types.Contains(type)));

            if (component == null)
            {
                return "";
            }

            else
            {
                if (useShortName)
                {
                    return component.short_name;
                }
                else
                {
                    return component.long_name;
                }
            }
        }

        #endregion

        #region Options

        /// <summary>
        /// Class que armazena as opções para pesquisa do cliente.
        /// </summary>
        public class GetCustomerDetailsOptions
        {
            #region Properties

            /// <summary>
            /// Tempo em milissegundos para esperar antes de chamar a API.
            /// </summary>
            public int WaitMillisecondsBeforeCallAPI { get; set; }

            #endregion
        }

        #endregion
    }

}
