using Newtonsoft.Json;

namespace Cyreren.Services.Helpers;

/// <summary>
/// Remembers which licence key and file date the cached cloud database was downloaded for;
/// lower-case names are the JSON field names in Cloud-Database/config.json.
/// </summary>
public class CloudDatabaseConfig
{
    public string licenceKey { get; set; } = "";
    public DateTime data { get; set; } = DateTime.MinValue;

    public static CloudDatabaseConfig GetCloudDatabaseConfig()
    {
        var filePath = GetFilePath();

        if (File.Exists(filePath))
        {
            // Deserialization errors from a corrupt file are not caught here.
            return JsonConvert.DeserializeObject<CloudDatabaseConfig>(File.ReadAllText(filePath));
        }

        return new CloudDatabaseConfig();
    }

    public void SaveConfigFile()
    {
        try
        {
            File.WriteAllText(GetFilePath(), JsonConvert.SerializeObject(this));
        }
        catch { }
    }

    private static string GetFilePath()
    {
        return Path.Combine(PastasPadrao.GetPastaCloudDatabase(), "config.json");
    }
}
