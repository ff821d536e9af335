/*
 * Returns a file URI for the representatives map page, index.html in the mapa_vendas_representante
 * module under the standard maps folder, with no query parameters, wrapped in the same start,
 * success, error and finish logging as the other map URL services.
 */
using Cyreren.Services;
using Serilog;
using System;
using System.IO;

namespace ValraRen.Services
{
    public static class MapaRepresentanteUrlServices
    {
        public static Uri GetUrlMapaRepresentante() 
        {
            Log.Information("[Gera URL Mapa de Representantes]: Iniciando");
            try
            {
                string diretorioMapas = PastasPadrao.GetPastaMapas();
                string caminhoArquivoMapaRepresentante = Path.Combine(diretorioMapas, "modulos", "mapa_vendas_representante", "index.html");
                Log.Information("[Gera URL Mapa de Representantes]: Gerado com sucesso");
                return new Uri(caminhoArquivoMapaRepresentante);
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Gera URL Mapa de Representantes]: Erro");
                throw;
            }
            finally
            {
                Log.Information("[Gera URL Mapa de Representantes]: Finalizado");
            }
        }
    }
}
