/*
 * Builds the standard Cyreren folder and file paths from the roaming application data folder,
 * composing each one through GetPastaCyreren so they all share one root. Temporary paths sit under
 * the system temp folder instead.
 */
using System;
using System.IO;

namespace Cyreren.Core.Helpers
{
    /// <summary>
    /// Standard Cyreren folder paths; the methods only build paths and never create folders.
    /// </summary>
    public abstract class PastasPadrao
    {
        public static string GetAppData()
        {
            return Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
        }

        public static string GetPastaCyreren()
        {
            return Path.Combine(PastasPadrao.GetAppData(), "Cyreren");
        }

        public static string GetPastaAnalises()
        {
            return Path.Combine(PastasPadrao.GetPastaCyreren(), "Análises");
        }

        public static string GetPastaMapas()
        {
            return Path.Combine(PastasPadrao.GetPastaCyreren(), "Mapas");
        }

        public static string GetPastaIntegrador()
        {
            return Path.Combine(PastasPadrao.GetPastaCyreren(), "Integrador");
        }

        /// <summary>
        /// This is the same folder that CloudDatabaseHelpers.GetCloudDatabasePath creates, so
        /// config.json sits beside Database.db.
        /// </summary>
        public static string GetPastaCloudDatabase()
        {
            return Path.Combine(PastasPadrao.GetPastaCyreren(), "Cloud-Database");
        }

        public static string GetCaminhoArquivoConfiguracoes()
        {
            return Path.Combine(PastasPadrao.GetPastaMapas(), "config.db");
        }

        public static string GetCaminhoBancoDemonstracao()
        {
            return Path.Combine(PastasPadrao.GetPastaCyreren(), "Demonstracao.DB");
        }

        public static string GetPastaTemporaria()
        {
            // Under the system temp folder, not the roaming profile; created when missing.
            return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "Cyreren")).FullName;
        }

        /// <summary>
        /// Each call gives a new GUID name inside the temp folder. Only the folder is created, not
        /// the entry, so the caller decides whether it becomes a file or a folder;
        /// DescompactZipFile extracts into it as a folder.
        /// </summary>
        public static string GetArquivoTemporario()
        {
            return Path.Combine(GetPastaTemporaria(), Guid.NewGuid().ToString());
        }
    }
}
