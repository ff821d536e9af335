/*
 * Keeps a local copy of the cloud database at a fixed path and refreshes it from the server only
 * when needed. DownloadDatabase asks HasNewCloudDatabaseAsync whether the server copy differs. If
 * it does, it fetches the compressed file through CRMServices and unpacks it over the local
 * database. It then saves the file's timestamp and licence key in CloudDatabaseConfig, which the
 * next check compares against.
 */
using System.Data.SQLite;
using Cyreren.Helpers;
using Cyreren.Services.Helpers;

namespace Cyreren.Services;

public static class CloudDatabaseServices
{
    public static string GetCloudDatabasePath()
    {
        string pasta = PastasPadrao.GetPastaCloudDatabase();
        if (!Directory.Exists(pasta))
        {
            Directory.CreateDirectory(pasta);
        }

        return Path.Combine(pasta, "Database.db");
    }

    public static async Task<string> DownloadDatabase(string key)
    {
        if (string.IsNullOrWhiteSpace(key)) throw new Exception("Chave obrigatória");

        string databasePath = GetCloudDatabasePath();

        // Returns the path unchanged; when the server has no database, the path may point to no
        // file.
        if (!await HasNewCloudDatabaseAsync(key))
        {
            return databasePath;
        }

        string compactedFilePath = await CRMServices.DownloadDatabase(key);

        DescompactarDB(compactedFilePath, key);
        GravarConfig(compactedFilePath, key);

        return databasePath;
    }

    public static async Task<bool> HasNewCloudDatabaseAsync(string licenceKey)
    {
        if (string.IsNullOrWhiteSpace(licenceKey)) throw new Exception("Chave obrigatória");

        var fileStatus = await CRMServices.GetOnlineDatabaseStatus(licenceKey);

        if (fileStatus == null)
        {
            return false;
        }

        var config = CloudDatabaseConfig.GetCloudDatabaseConfig();
        var fileLastModifiedDate = GetLastModifiedDate(fileStatus);

        if (licenceKey != config.licenceKey) // Chaves diferentes
        {
            return true;
        }

        if (!HasCloudDatabase())
        {
            return true;
        }

        //Datas diferentes
        if (config.data.Subtract(fileLastModifiedDate).TotalSeconds != 0)
        {
            return true;
        }

        return false;
    }

    /// <summary>
    /// Unlike HasNewCloudDatabaseAsync, this swallows every exception, including a blank key or a
    /// failed request, and reports false.
    /// </summary>
    public static async Task<bool> HasCloudDatabaseAsync(string key)
    {
        try
        {
            var result = await CRMServices.GetOnlineDatabaseStatus(key);

            return result != null;
        }
        catch
        {
            return false;
        }
    }

    #region Helpers

    internal static void DescompactarDB(string compactedFilePath, string licenceKey)
    {
        string tempFolder = Path.Combine(PastasPadrao.GetPastaTemporariaExclusiva(), Guid.NewGuid().ToString());

        string cloudDatabasePath = GetCloudDatabasePath();

        CompactHelpers.DescompactZipFile(compactedFilePath, tempFolder, licenceKey, PastasPadrao.GetPastaTemporaria());

        // If the LZMA step throws, the extracted content is copied over the database unchanged,
        // replacing any existing copy.
        try
        {
            CompactHelpers.DescompactLZMAFile(tempFolder, cloudDatabasePath);
        }
        catch
        {
            File.Copy(tempFolder, cloudDatabasePath, true);
        }
    }

    internal static void GravarConfig(string compactedFilePath, string licenceKey)
    {
        var config = CloudDatabaseConfig.GetCloudDatabaseConfig();
        // GetLastWriteTime returns local time, matching the ToLocalTime conversion in
        // GetLastModifiedDate.
        config.data = File.GetLastWriteTime(compactedFilePath);
        config.licenceKey = licenceKey;
        config.SaveConfigFile();
    }

    /// <summary>
    /// Null gives DateTime.MinValue. Otherwise ToLocalTime converts the date, treating an
    /// Unspecified Kind as UTC.
    /// </summary>
    internal static DateTime GetLastModifiedDate(CRMServices.CloudDatabaseFile fileStatus)
    {
        if (fileStatus == null)
        {
            return DateTime.MinValue;
        }

        return fileStatus.lastModifiedDate.ToLocalTime();
    }

    internal static bool HasCloudDatabase()
    {
        return File.Exists(GetCloudDatabasePath());
    }

    #endregion
}
