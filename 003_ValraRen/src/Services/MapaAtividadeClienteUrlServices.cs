/*
 * Builds a local HTML map of activity per customer. Activity is computed for customers at the
 * selected end date and period, honoring the preference to disregard returns. The resulting points
 * are serialized into dados.json in a temporary folder that also receives a copy of the customer
 * map module, and the returned Uri is the path of mapa.html in that folder.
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

public static class MapaAtividadeClienteUrlServices
{
    private static void CopiaArquivos(string diretorioDestino)
    {
        var pastaPadrao = Path.Combine(PastasPadrao.GetPastaMapas(), "modulos", "mapa_atividade_cliente");
        DirectoryHelpers.CopiarDiretorio(pastaPadrao, diretorioDestino, true);
    }

    private static string CriaJson(IEnumerable<ILocalizavel> pontosNoMapa, string diretorioTemporario)
    {
        var json = JsonConvert.SerializeObject(pontosNoMapa, Formatting.None);
        var path = Path.Combine(diretorioTemporario, "dados.json");
        // Written as data= followed by compact JSON, replacing any existing file. The caller does
        // not use the returned path.
        File.WriteAllText(path, $"data={json}");
        return path;
    }

    public static async Task<Uri> GetUrlMapaAtividadeCliente(Database database)
    {
        Log.Information("[Gera URL Mapa de Atividade por Cliente]: Iniciando");

        try
        {
            var atividade = AtividadeService.GetAtividadeNaData(new Model.Elemento.Cliente(database), database.DataFinalSelecionada, database.PeriodoSelecionado, database.PeriodoPermitido, ConfiguracoesAtividade.GetFromPreferences(), Preferencias.GetPreferencias().DesconsiderarDevolucoes);
            var pontos = await MapaAtividadeClienteItem.ListaAsync(database, atividade);

            // Module files are copied before the JSON is written, so dados.json is written last
            // and replaces any file of the same name that came from the module.
            var diretorioTemporario = PastasPadrao.GetPastaTemporariaExclusiva();
            CopiaArquivos(diretorioTemporario);
            CriaJson(pontos, diretorioTemporario);

            var path = Path.Combine(diretorioTemporario, "mapa.html");

            Log.Information("[Gera URL Mapa de Atividade por Cliente]: Gerado com sucesso");

            return new Uri(path);
        }
        catch (Exception e)
        {
            // Every failure inside the try, including reading the activity settings, is logged
            // here and rethrown. Finalizado is logged either way.
            Log.Error(e, "[Gera URL Mapa de Atividade por Cliente]: Erro");
            throw;
        }
        finally
        {
            Log.Information("[Gera URL Mapa de Atividade por Cliente]: Finalizado");
        }
    }
}
