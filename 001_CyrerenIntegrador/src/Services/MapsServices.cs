/*
 * Builds a static map image URL that shows a red marker at the given coordinates, with the zoom
 * level picked from the requested distance.
 */
using Cyreren.Integrador.Helpers;

namespace Cyreren.Integrador.Services
{
    public static class MapsServices
    {
        private static readonly string URL_GOOGLE_MAPS = Cyreren.Core.Helpers.Enderecos.Resolve("https://maps.googleapis.com/maps/api/staticmap");
        public enum eDistanciaMapa { Estado, Rua }
        public static string GetMapUrlFromCoordinates(string latitude, string longitude, double width, double height, eDistanciaMapa distancia)
        {
            // Estado gives zoom 5, a wide regional view, and Rua gives 18, which is street level.
            int zoom = distancia == eDistanciaMapa.Estado ? 5 : 18;
            UrlFactory builderMapa = new UrlFactory(URL_GOOGLE_MAPS);
            builderMapa.AddParameter("zoom", zoom.ToString());
            // The doubles are formatted with the current culture. Widths of 640 and 480 give
            // 640x480, but a fractional width may render with a comma.
            builderMapa.AddParameter("size", string.Format("{0}x{1}", width, height));
            builderMapa.AddParameter("markers", "color:red|" + latitude + "," + longitude);
            builderMapa.AddParameter("key", "YOUR_GOOGLE_MAPS_API_KEY");
            builderMapa.AddParameter("language", "pt-br");
            return builderMapa.GetFullUrl();
        }
    }
}
