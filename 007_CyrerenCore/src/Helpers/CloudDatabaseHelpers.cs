/*
 * Keeps a local copy of the licensee's cloud database in step with the server. DownloadDatabase
 * asks HasNewCloudDatabaseAsync whether the online file differs from the recorded one. If it does,
 * it fetches the archive through CRMServices, unpacks it into Database.db and then records the key
 * and archive timestamp in CloudDatabaseConfig. The config and the database share the
 * Cloud-Database folder under the roaming profile.
 */
using Cyreren.Core.Services;
using System;
using System.IO;
using System.Threading.Tasks;

namespace Cyreren.Core.Helpers
{
    public static class CloudDatabaseHelpers
    {
        /// <summary>
        /// Creates the folder when it is missing, so the returned Database.db path is writable even
        /// before the file exists.
        /// </summary>
        public static string GetCloudDatabasePath()
        {
            var appData = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
            var cloudPath = Path.Combine(appData, "Cyreren", "Cloud-Database");

            if (!Directory.Exists(cloudPath))
            {
                Directory.CreateDirectory(cloudPath);
            }

            return Path.Combine(cloudPath, "Database.db");
        }

        public static async Task<string> DownloadDatabase(string key)
        {
            if (string.IsNullOrWhiteSpace(key))
                throw new Exception("Chave obrigatória");

            var databasePath = GetCloudDatabasePath();

            var hasNew = await HasNewCloudDatabaseAsync(key);

            if (!hasNew)
                return databasePath;

            var fileDownloaded = await CRMServices.DownloadDatabase(key);

            // The archive is unpacked before the config is saved. If unpacking throws, the old
            // date stays on record and the next call still reports a new version.
            DescompactFile(fileDownloaded, key);
            SaveCloudDatabaseConfig(fileDownloaded, key);

            return databasePath;
        }

        public static async Task<bool> HasNewCloudDatabaseAsync(string licenceKey)
        {
            if (string.IsNullOrWhiteSpace(licenceKey))
                throw new Exception("Chave obrigatória");

            // busca a versão disponível
            var onlineStatus = await CRMServices.GetOnlineDatabaseStatus(licenceKey);

            if (onlineStatus == null)
                return false;

            // verifica se a versão possui banco na nuvem local
            var config = CloudDatabaseConfig.GetCloudDatabaseConfig();
            var fileDate = GetOnlineFileDate(onlineStatus);

            // A different key forces a download even when the dates match, because the local file
            // was fetched for another key.
            if (licenceKey != config.licenceKey)
                return true;

            if (!HasCloudDatabaseFile())
                return true;

            // The timestamps must be identical, fractions included. For example, a saved
            // 10:00:00.5 against an online 10:00:00 gives 0.5 seconds and counts as new.
            if (config.data.Subtract(fileDate).TotalSeconds == 0)
                return false;

            return true;
        }

        public static async Task<bool> HasCloudDatabaseAsync(string key)
        {
            try
            {
                // Any failure of the status call counts as no cloud database.
                return await CRMServices.GetOnlineDatabaseStatus(key) != null;
            }
            catch
            {
                return false;
            }
        }

        internal static void DescompactFile(string compactedFilePath, string licenceKey)
        {
            // Descompacta o arquivo para a pasta temporária
            var tempFilePath = Path.Combine(PastasPadrao.GetPastaTemporaria(), Guid.NewGuid().ToString());

            var localFilePath = CloudDatabaseHelpers.GetCloudDatabasePath();

            // The zip is opened with the licence key as its password and yields a temp file. That
            // file is then decoded as LZMA. If decoding throws, the temp file is taken as the
            // database itself and copied over.
            CompactHelpers.DescompactZipFile(compactedFilePath, tempFilePath, licenceKey);

            try
            {
                CompactHelpers.DescompactLZMAFile(tempFilePath, localFilePath);
            }
            catch
            {
                File.Copy(tempFilePath, localFilePath, true);
            }
        }

        internal static void SaveCloudDatabaseConfig(string compactedFilePath, string licenceKey)
        {
            var config = CloudDatabaseConfig.GetCloudDatabaseConfig();

            config.data = File.GetLastWriteTime(compactedFilePath);
            config.licenceKey = licenceKey;

            config.SaveConfigFile();
        }

        internal static DateTime GetOnlineFileDate(CRMServices.CloudDatabaseFile fileStatus)
        {
            if (fileStatus == null)
                return DateTime.MinValue;

            return fileStatus.lastModifiedDate.ToLocalTime();
        }

        internal static bool HasCloudDatabaseFile()
        {
            return File.Exists(GetCloudDatabasePath());
        }
    }
}
