/*
 * Keeps downloaded static map images as PNG files in a cache folder, each named after the sorted
 * pins, size, zoom and marker size so that the same request maps to the same file. A lookup
 * returns the file path only when that file already exists. Saving downloads the image to that
 * path and prunes year-old files while the download runs.
 */
using System.Net.Http;
using System.IO;
using ValraRen.Configuration;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using Cyreren.Services;
using Serilog;

namespace ValraRen.Services;

public static class GoogleStaticMapCacheService
{
    private static string CacheMapsPath => Path.Combine(PastasPadrao.GetPastaMapas(), "cache", "maps", "customerStatic");

    /// <summary>
    /// Deletes files whose creation time is more than 365 days old. Any exception stops the rest of
    /// the sweep and is only logged.
    /// </summary>
    public static void CleanCache()
    {
        if (!Directory.Exists(CacheMapsPath))
            return;

        try
        {
            var filesBeforeDate = DateTime.UtcNow.AddDays(-365);
            var files = Directory.GetFiles(CacheMapsPath);
            foreach (var file in files)
                if (File.GetCreationTime(file) < filesBeforeDate)
                    File.Delete(file);
        }
        catch (Exception e)
        {
            Log.Warning(e, "[Mapa estático]: Erro ao limpar cache de mapas");
        }
    }

    public static string? GetMapFromCache(IEnumerable<(string lat, string lng)> locations, int mapWidth, int mapHeight, int zoom, eMarkerSize markerSize)
    {
        if (!Directory.Exists(CacheMapsPath))
            return null;

        var fileName = GetFilePath(locations, mapWidth, mapHeight, zoom, markerSize);
        // GetFilePath already returns a rooted path, so Path.Combine gives it back unchanged.
        var path     = Path.Combine(CacheMapsPath, fileName);

        if (File.Exists(path))
            return path;

        return null;
    }

    public static async Task<string?> SaveMapInCache(string urlImage, IEnumerable<(string lat, string lng)> locations, int mapWidth, int mapHeight, int zoom, eMarkerSize markerSize)
    {
        try
        {
            if (!Directory.Exists(CacheMapsPath))
                Directory.CreateDirectory(CacheMapsPath);

            var filePath = GetFilePath(locations, mapWidth, mapHeight, zoom, markerSize);

            using var http = new HttpClient();
            var       uri  = new Uri(urlImage);
            // The download is started before CleanCache and awaited after it, so pruning runs
            // while the image is fetched. A failed download is logged and returns null instead of
            // throwing.
            var download = http.DownloadFileTaskAsync(uri, filePath);

            CleanCache();

            await download;
            
            return filePath;
        }
        catch (Exception e)
        {
            Log.Warning(e, "[Mapa estático]: Erro ao salvar mapa em cache");
            return null;
        }
    }

    private static string GetFilePath(IEnumerable<(string lat, string lng)> locations, int mapWidth, int mapHeight, int zoom, eMarkerSize markerSize)
    {
        // Pins are ordered by latitude and then longitude, compared as strings, so the same set of
        // locations in any order produces one file name.
        var pins     = locations.OrderBy(location => location.lat).ThenBy(location => location.lng).Select(location => location.lat + "," + location.lng);
        var pinsText = string.Join("%", pins);
        var fileName = $"{pinsText}_{mapWidth}x{mapHeight}_{zoom}_{markerSize}.png";
        return Path.Combine(CacheMapsPath, fileName);
    }
}
