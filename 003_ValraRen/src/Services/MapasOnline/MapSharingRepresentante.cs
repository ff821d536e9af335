/*
 * Representatives variant of MapSharingBase that holds only the item loader and builds its two
 * endpoints through Settings.Endereco.
 */
using ValraRen.Configuration;
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ValraRen.Services.MapasOnline
{
    public class MapSharingRepresentante : MapSharingBase
    {
        private readonly Func<Task<IEnumerable<ILocalizavel>>> _getItems;

        public override Func<Task<IEnumerable<ILocalizavel>>> GetItems => _getItems;

        public MapSharingRepresentante(Func<Task<IEnumerable<ILocalizavel>>> GetItems) 
        {
            _getItems = GetItems;
        }

        public override string GetUrl(string guidMap)
        {
            // The viewer address passes the map code as the mapa query parameter of index.html.
            // PostUrl instead puts the client code in the path under representantes/v2, a
            // different base path.
            return Settings.Endereco($"https://online-maps.example/representantesv2/index.html?mapa={guidMap}");
        }

        public override string PostUrl(string guidCliente)
        {
            return Settings.Endereco($"https://online-maps.example/representantes/v2/{guidCliente}");
        }
    }
}
