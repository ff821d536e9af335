/*
 * Resolves a static map image for customer locations. It prefers a cached local file; otherwise it
 * builds a Google Static Maps request URL after a delay and caches the downloaded image. The
 * returned Uri points to the local file when the cache has it or manages to save it, and to the
 * remote request URL when saving fails.
 */
using ValraRen.Configuration;
using ValraRen.Helpers;
using ValraRen.Model;
using Serilog;

namespace ValraRen.Services;

public static class GoogleStaticMapService
{
    public class StaticMapOptions
    {
        public int?         Zoom { get; set; }
        public eMarkerSize? MarkerSize { get; set; }
        public int?         MillisecondsBeforeCallApi { get; set; } // Coloca um delay antes de chamar a API do Google
    }

    /// <summary>
    /// Função somente para mapas com marcadores para os clientes. 
    /// Verifica primeiro se existe o mesmo mapa em cache, se não, busca na API do Google
    /// </summary>
    public static async Task<Uri> GetCustomerStaticMapUrl(IEnumerable<(string lat, string lng)> locations, int mapWidth, int mapHeight, CancellationToken ct, StaticMapOptions? options)
    {
        // When options or one of its members is null, the defaults are zoom 3, tiny markers and a
        // 1000 ms wait.
        var zoom = options?.Zoom ?? 3;
        var markerSize = options?.MarkerSize ?? eMarkerSize.Tiny;
        var millisecondsBeforeCallApi = options?.MillisecondsBeforeCallApi ?? 1000;

        var mapFromCache = GoogleStaticMapCacheService.GetMapFromCache(locations, mapWidth, mapHeight, zoom, markerSize);
        if (mapFromCache != null)
        {
            Log.Information("[Mapa estático]: Recuperado do cache");
            return new Uri(mapFromCache);
        }
        
        // The token only cancels this wait, which then throws. The URL building and the download
        // below do not observe it.
        await Task.Delay(millisecondsBeforeCallApi, ct);
        var apiMap = GetMapFromApi(locations, mapWidth, mapHeight, zoom, markerSize);
        var savedMapInCache = await GoogleStaticMapCacheService.SaveMapInCache(apiMap.ToString(), locations, mapWidth, mapHeight, zoom, markerSize);

        Log.Information("[Mapa estático]: Recuperado da API");
        return savedMapInCache != null ? new Uri(savedMapInCache) : apiMap;
    }

    /// <summary>
    /// Requests scale 2, so the image is twice the given width and height in pixels. Pins keep
    /// their input order here, unlike the sorted order used in the cache file name.
    /// </summary>
    private static Uri GetMapFromApi(IEnumerable<(string lat, string lng)> locations, int mapWidth, int mapHeight, int zoom, eMarkerSize markerSize)
    {
        const string mapId = "YOUR_GOOGLE_MAP_ID";
        var  apiKey = Settings.GOOGLE_MAPS_KEY;
        var    url      = new UrlFactory(new Uri(Settings.Endereco("https://maps.googleapis.com/maps/api/staticmap")));
        url.AddParameter("language", "pt-br");
        url.AddParameter("size",     mapWidth + "x" + mapHeight);
        url.AddParameter("scale",    "2");
        url.AddParameter("zoom",     zoom.ToString());
        url.AddParameter("maptype",  "roadmap");
        url.AddParameter("key",      apiKey);
        url.AddParameter("map_id",   mapId);
        var pins     = string.Join("|", locations.Select(location => location.lat + "," + location.lng));
        // Any size other than Tiny is sent as "mid".
        var size     = markerSize == eMarkerSize.Tiny ? "tiny" : "mid";
        url.AddParameter("markers", $"size:{size}|{pins}");
        return url.GetFullUrl();
    }
}
