/*
 * Builds paths inside the standard Cyreren, Integrador and temporary folders, and copies a file
 * into the temporary folder.
 */
using Cyreren.Core.Helpers;
using System;
using System.IO;
using System.Threading.Tasks;

namespace Cyreren.Integrador.Services
{
    public static class FileHelpers
    {
        public static string GetCyrerenFile(string fileName)
        {
            return Path.Combine(PastasPadrao.GetPastaCyreren(), fileName);
        }

        public static string GetIntegradorFile(string fileName)
        {
            return Path.Combine(PastasPadrao.GetPastaIntegrador(), fileName);
        }

        public async static Task<string> GetTemporaryFileAsync(string originalFile)
        {
            string filename = Path.GetFileName(originalFile);
            var pastaTemporaria = PastasPadrao.GetPastaTemporaria();
            var tempFile = Path.Combine(pastaTemporaria, filename);

            // The copy runs on the thread pool and overwrites any temporary file with the same
            // name, so two sources with the same name in different folders share one temporary
            // path.
            await Task.Run(() =>
            {
                File.Copy(originalFile, tempFile, true);
            });

            return tempFile;
        }
    }
}
