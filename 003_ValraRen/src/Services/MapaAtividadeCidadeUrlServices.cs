/*
 * Builds a local HTML map of activity per city. It computes the activity at the selected end date
 * and period, lists the map points for that activity, copies the city map module folder into a
 * temporary folder, and writes the points there as dados.json. The returned Uri is the path of
 * mapa.html in that folder.
 */
using System.IO;
using Newtonsoft.Json;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers;
using Cyreren.Services;
using Serilog;


namespace ValraRen.Services;

public static class MapaAtividadeCidadeUrlServices
{
    private static void CopiaArquivos(string diretorioDestino)
    {
        var pastaPadrao = Path.Combine(PastasPadrao.GetPastaMapas(), "modulos", "mapa_atividade_cidade");
        DirectoryHelpers.CopiarDiretorio(pastaPadrao, diretorioDestino, true);
    }

    private static string CriaJson(IEnumerable<ILocalizavel> pontosNoMapa, string diretorioTemporario)
    {
        var json = JsonConvert.SerializeObject(pontosNoMapa, Formatting.None);
        var path = Path.Combine(diretorioTemporario, "dados.json");
        // The file holds an assignment, data= followed by the JSON, rather than bare JSON, so a
        // JSON parser cannot read it as is.
        File.WriteAllText(path, $"data={json}");
        return path;
    }

    public static async Task<Uri> GetUrlMapaAtividade(Database database)
    {
        Log.Information("[Gera URL Mapa de Atividade por Cliente]: Iniciando");

        // This runs before the try block, so a failure here is neither logged as an error nor
        // followed by the Finalizado entry.
        var config = ConfiguracoesAtividade.GetFromPreferences();

        try
        {
            var atividade = AtividadeService.GetAtividadeNaData(new Model.Elemento.Cidade(database), database.DataFinalSelecionada, database.PeriodoSelecionado, database.PeriodoPermitido, config, Preferencias.GetPreferencias().DesconsiderarDevolucoes);
            var pontos = await MapaAtividadeCidadeItem.ListaAsync(database, atividade);

            var diretorioTemporario = PastasPadrao.GetPastaTemporariaExclusiva();
            CopiaArquivos(diretorioTemporario);
            CriaJson(pontos, diretorioTemporario);

            var path = Path.Combine(diretorioTemporario, "mapa.html");

            Log.Information("[Gera URL Mapa de Atividade por Cliente]: Gerado com sucesso");

            return new Uri(path);
        }
        catch (Exception e)
        {
            // Logs the error and rethrows it with its original stack trace. The finally entry is
            // written on both success and failure.
            Log.Error(e, "[Gera URL Mapa de Atividade por Cliente]: Erro");
            throw;
        }
        finally
        {
            Log.Information("[Gera URL Mapa de Atividade por Cliente]: Finalizado");
        }
    }
}
