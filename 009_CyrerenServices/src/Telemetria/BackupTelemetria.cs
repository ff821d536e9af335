/*
 * Keeps telemetry events that have not been sent in a JSON file in the program folder, so they
 * survive between runs. Adicionar reads the whole file, appends the new events and rewrites it.
 * GetEventos returns the stored list, and ExcluiBackup removes the file once a send is done.
 */
using Newtonsoft.Json;
namespace Cyreren.Services.Telemetria;
public static class BackupTelemetria
{
    private static string _arquivo = Path.Combine(PastasPadrao.GetPastaCyreren(), "telemetriav2.json");
    
    public static void ExcluiBackup()
    {
        try
        {
            if (File.Exists(_arquivo))
            {
                File.Delete(_arquivo);
            }

        }
        catch (Exception e)
        {
            Console.WriteLine($"Erro: {e.Message}");
        }
    }

    public static void Adicionar(List<TelemetriaEvento> eventos)
    {
        try
        {
            // If reading fails, GetEventos rethrows, so the catch below logs the error and nothing
            // is rewritten, leaving the file as it was.
            var cache = GetEventos();
            cache.AddRange(eventos);
            SalvarBackup(cache);
        }
        catch (Exception e)
        {
            Console.WriteLine($"Erro: {e.Message}");
        } 
    }

    private static void SalvarBackup(List<TelemetriaEvento> cache)
    {
        try
        {
            var conteudo = JsonConvert.SerializeObject(cache);
            File.WriteAllText(_arquivo, conteudo);
        }
        catch (Exception e)
        {
            Console.WriteLine($"Erro: {e.Message}");
        }
    }

    public static List<TelemetriaEvento> GetEventos()
    {
        try
        {
            // A missing file means there are no pending events, so an empty list is returned.
            if (!File.Exists(_arquivo))
                return new List<TelemetriaEvento>();
            var texto = File.ReadAllText(_arquivo);
            return JsonConvert.DeserializeObject<List<TelemetriaEvento>>(texto);
        }
        catch (Exception e)
        {
            Console.WriteLine($"Erro: {e.Message}");
            throw;
        }
    }
}
