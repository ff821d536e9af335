/*
 * Heat-map variant of MapSharingBase. It returns the item loader given to its constructor and
 * builds both sharing endpoints through Settings.Endereco.
 */
using ValraRen.Configuration;
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace ValraRen.Services.MapasOnline
{
    public class MapSharingCalor : MapSharingBase
    {
        private readonly Func<Task<IEnumerable<ILocalizavel>>> _getItems;
        private readonly eFormatoValor _formatoValor;
        private readonly string _nomeTipo;

        public override Func<Task<IEnumerable<ILocalizavel>>> GetItems => _getItems;

        public MapSharingCalor(Func<Task<IEnumerable<ILocalizavel>>> GetItems, eFormatoValor formatoValor, string nomeTipo) 
        {
            _getItems = GetItems;
            _formatoValor = formatoValor;
            _nomeTipo = nomeTipo;
        }

        public override string GetUrl(string guidMap)
        {
            return Settings.Endereco($"https://online-maps.example/calorV2/{guidMap}");
        }

        public override string PostUrl(string guidCliente)
        {
            // The POST path carries the format as its enum integer and the type name, as given, as
            // its last segment; GetUrl needs only the map code.
            return Settings.Endereco($"https://online-maps.example/calorV2/{guidCliente}/{(int)_formatoValor}/{_nomeTipo}");
        }
    }
}
