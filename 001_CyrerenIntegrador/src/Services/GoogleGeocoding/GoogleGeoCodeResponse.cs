/*
 * Maps a geocoding reply onto typed objects and reads from it a lookup status, a precision level,
 * a country test and named address parts. GetStatusLocalizacao judges the whole reply. Each Result
 * answers its own questions by scanning its address_components through one shared lookup,
 * GetAddressComponentNameByTypes, using the type set that identifies each part.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Cyreren.Integrador.DataModel;

namespace Cyreren.Integrador.Services.GoogleGeocoding
{
    public class GoogleGeoCodeResponse
    {
        public string status { get; set; }
        public Result[] results { get; set; }

        public eStatusLocalizacao GetStatusLocalizacao()
        {
            // The quota status is checked first, so it wins even when results are present. No
            // other status value is examined, and the outcome then depends only on whether results
            // holds entries.
            if (this.status == "OVER_QUERY_LIMIT") return eStatusLocalizacao.LimiteExcedido;
            if (this.results == null) return eStatusLocalizacao.NaoEncontrado;
            else if (this.results.Length == 0) return eStatusLocalizacao.NaoEncontrado;
            else return eStatusLocalizacao.Geolocalizado;
        }
    }

    public class Result
    {
        public string formatted_address { get; set; }
        public Geometry geometry { get; set; }
        public string[] types { get; set; }
        public AddressComponent[] address_components { get; set; }
        public string place_id { get; set; }

        public string Numero { get { return GetAddressComponentNameByTypes(new string[] { "street_number" }); } }
        public string Rua { get { return GetAddressComponentNameByTypes(new string[] { "route" }); } }
        public string Cidade { get { return GetAddressComponentNameByTypes(new string[] { "administrative_area_level_2", "political" }); } }
        public string Estado { get { return GetAddressComponentNameByTypes(new string[] { "administrative_area_level_1", "political" }, true); } }
        public string CEP { get { return GetAddressComponentNameByTypes(new string[] { "postal_code" }); } }
        public string Bairro { get { return GetAddressComponentNameByTypes(new string[] { "sublocality_level_1", "sublocality", "political" }); } }

        public ePrecisaoLocalizacao GetPrecisao()
        {
            void Valida()
            {
                var type = this.geometry.location_type;
                if (string.IsNullOrEmpty(type)) throw new Exception("Esta localização não possui tipo");
                var typesValidos = new List<string>() { "ROOFTOP", "RANGE_INTERPOLATED", "GEOMETRIC_CENTER", "APPROXIMATE" };
                if (!typesValidos.Contains(type)) throw new Exception("Tipo de localização inválido");
            }
            Valida();
            // Only ROOFTOP counts as exact. The other three accepted types all map to approximate,
            // and any other value was already rejected by Valida.
            if (geometry.location_type == "ROOFTOP") return ePrecisaoLocalizacao.Exata;
            return ePrecisaoLocalizacao.Aproximada;
        }

        public bool EhBrasil()
        {
            var shortName = GetAddressComponentNameByTypes(new string[] { "country", "political" }, true);
            return shortName.Equals("BR", StringComparison.InvariantCultureIgnoreCase);
        }

        /// <summary>
        /// Returns the first component whose every type appears in the requested set, so the set
        /// lists allowed types rather than required ones. For Cidade's set, a component typed
        /// [administrative_area_level_2, political] matches, while [locality, political] does not
        /// because locality is outside the set. A component with an empty types array passes All
        /// for any request. Returns null when nothing matches.
        /// </summary>
        private string GetAddressComponentNameByTypes(string[] types, bool useShortName = false)
        {
            var address = address_components.FirstOrDefault(a => a.types.All(type => types.Contains(type)));
            if (address == null) return null;
            return useShortName ? address.short_name : address.long_name;
        }

        public class Geometry
        {
            public string location_type { get; set; }
            public Location location { get; set; }
        }

        public class Location
        {
            public string lat { get; set; }
            public string lng { get; set; }
        }

        public class AddressComponent
        {
            public string long_name { get; set; }
            public string short_name { get; set; }
            public string[] types { get; set; }
        }
    }
}
