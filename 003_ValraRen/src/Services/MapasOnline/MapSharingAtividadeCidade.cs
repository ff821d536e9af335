/*
 * Feeds MapSharingBase a caller-supplied item source and the endpoints under the "cidades" path.
 * CreateOnlineMapAsync posts the items to PostUrl with the client GUID, then passes the response
 * body to GetUrl, which appends it to the same path to give the map's address.
 */
using ValraRen.Configuration;
using ValraRen.Model;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.Net.Http;
using System.Threading.Tasks;

namespace ValraRen.Services.MapasOnline
{
    public class MapSharingAtividadeCidade : MapSharingBase
    {
        private readonly Func<Task<IEnumerable<ILocalizavel>>> _getItems;
        public override Func<Task<IEnumerable<ILocalizavel>>> GetItems => _getItems;

        public MapSharingAtividadeCidade(Func<Task<IEnumerable<ILocalizavel>>> GetItems)
        {
            _getItems = GetItems;
        }

        public override string GetUrl(string guidMap) => Settings.Endereco($"https://maps-service.example/inatividade/cidades/{guidMap}");

        public override string PostUrl(string guidCliente) => Settings.Endereco($"https://maps-service.example/inatividade/cidades/{guidCliente}");
    }
}
