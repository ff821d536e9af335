/*
 * Reads and writes settings.json in the cloud-database folder, which holds the last import time.
 * Setting the date reads the current file, changes that field and writes the file back indented.
 * GetUltimaImportacao turns any read or parse error into null.
 */
using Cyreren.Core.Helpers;
using SelriVik.Models;
using System.Text.Json;

namespace SelriVik.Services;

public static class SettingsServices
{
    public static void SetUltimaImportacao(DateTime data)
    {
        var settings = GetSettings();
        settings.DataUltimaImportacao = data;
        SaveSettings(settings);
    }

    public static DateTime? GetUltimaImportacao()
    {
        try
        {
            return GetSettings().DataUltimaImportacao;
        }
        catch
        {
            return null;
        }
    }

    private static Settings GetSettings()
    {
        var caminhoArquivoSettings = GetCaminhoSettings();

        // A missing file gives default settings whose date is DateTime.MinValue, not null.
        if (!File.Exists(caminhoArquivoSettings))
        {
            return new Settings();
        }

        var settingsJson = File.ReadAllText(caminhoArquivoSettings);
        return JsonSerializer.Deserialize<Settings>(settingsJson) ?? throw new Exception("Erro ao resgatar configurações");
    }

    private static void SaveSettings(Settings settings)
    {
        var caminhoArquivoSettings = GetCaminhoSettings();
        var settingsJson = JsonSerializer.Serialize(settings, new JsonSerializerOptions() { WriteIndented = true });
        File.WriteAllText(caminhoArquivoSettings, settingsJson);
    }

    private static string GetCaminhoSettings()
    {
        var pastaCloudDatabase = PastasPadrao.GetPastaCloudDatabase();
        return Path.Combine(pastaCloudDatabase, "settings.json");
    }
}
