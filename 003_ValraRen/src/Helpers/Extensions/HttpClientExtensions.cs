/*
 * Streams the body of a GET request straight into a new file; FileMode.CreateNew makes the call
 * throw if that file already exists.
 */
using System.IO;
using System.Net.Http;

namespace ValraRen.Helpers.Extensions
{
    public static class HttpClientExtensions
    {
        public static async Task DownloadFileTaskAsync(
                  this HttpClient client, Uri uri, string FileName)
        {
            using var s = await client.GetStreamAsync(uri);
            using var fs = new FileStream(FileName, FileMode.CreateNew);
            await s.CopyToAsync(fs);
        }
    }
}
