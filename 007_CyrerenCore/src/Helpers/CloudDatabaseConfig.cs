/*
 * Stores the licence key and archive timestamp of the last unpacked cloud database as JSON in
 * config.json, inside the Cloud-Database folder. GetCloudDatabaseConfig loads the file, or returns
 * defaults when it is absent. Callers change the properties and call SaveConfigFile, which writes
 * the whole object back and ignores any write error.
 */
using Newtonsoft.Json;
using System;
using System.IO;

namespace Cyreren.Core.Helpers
{
    public class CloudDatabaseConfig
    {
        public string licenceKey { get; set; } = "";
        /// <summary>
        /// MinValue means no download has been recorded yet.
        /// </summary>
        public DateTime data { get; set; } = DateTime.MinValue;

        public static CloudDatabaseConfig GetCloudDatabaseConfig()
        {
            var filePath = GetFilePath();

            if (File.Exists(filePath))
            {
                return GetConfigFromFile(filePath);
            }

            return new CloudDatabaseConfig();
        }

        public void SaveConfigFile()
        {
            try
            {
                var filePath = GetFilePath();

                var json = JsonConvert.SerializeObject(this);

                File.WriteAllText(filePath, json);
            }
            catch { }
        }

        private static CloudDatabaseConfig GetConfigFromFile(string filePath)
        {
            return JsonConvert.DeserializeObject<CloudDatabaseConfig>(File.ReadAllText(filePath));
        }

        private static string GetFilePath()
        {
            return Path.Combine(PastasPadrao.GetPastaCloudDatabase(), "config.json");
        }
    }
}
