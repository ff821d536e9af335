/*
 * Plugs a caller-given item loader into MapSharingBase, together with endpoints under the
 * "clientes" path. The items are posted to PostUrl using the client GUID, and the text the service
 * returns becomes the last segment of the URL that GetUrl builds.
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
    public class MapSharingAtividadeCliente : MapSharingBase
    {
        private readonly Func<Task<IEnumerable<ILocalizavel>>> _getItems;
        public override Func<Task<IEnumerable<ILocalizavel>>> GetItems => _getItems;

        public MapSharingAtividadeCliente(Func<Task<IEnumerable<ILocalizavel>>> GetItems)
        {
            _getItems = GetItems;
        }

        public override string GetUrl(string guidMap) => Settings.Endereco($"https://maps-service.example/inatividade/clientes/{guidMap}");

        public override string PostUrl(string guidCliente) => Settings.Endereco($"https://maps-service.example/inatividade/clientes/{guidCliente}");
    }
}
