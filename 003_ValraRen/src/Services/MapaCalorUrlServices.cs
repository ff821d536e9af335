/*
 * Builds a local file URI for the heat map page under the standard maps folder and appends two
 * query parameters: a numeric value format and the singular name of the selected type. Both come
 * from the element that ElementoFactory returns for the selection. Start, success, error and
 * finish are logged. Errors are logged and rethrown, and the finally block writes the finish
 * message on both paths.
 */
using ValraRen.Helpers;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Services;
using Serilog;
using System;
using System.IO;

namespace ValraRen.Services
{
    public static class MapaCalorUrlServices
    {
        public static Uri GetUrlMapaCalor(eTipoSelecao tipoMapaCalor, Database virtualDatabase) 
        {
            Log.Information("[Gera URL Mapa de Calor]: Iniciando");
            try
            {
                string diretorioMapas = PastasPadrao.GetPastaMapas();
                string caminhoArquivoMapaCalor = Path.Combine(diretorioMapas, "modulos", "mapa_calor", "mapa.html");

                UrlFactory urlFactory = new UrlFactory(new Uri(caminhoArquivoMapaCalor));
                // The format enum is cast to its integer before it becomes text, so the page
                // receives a number rather than the enum name. Each helper asks ElementoFactory
                // for the element separately.
                urlFactory.AddParameter("formato", ((int)GetFormatoNumerico(tipoMapaCalor, virtualDatabase)).ToString());
                urlFactory.AddParameter("nomeTipo", GetNomeTipo(tipoMapaCalor, virtualDatabase));

                Uri urlMapaCalor = urlFactory.GetFullUrl();

                Log.Information("[Gera URL Mapa de Calor]: Gerado com sucesso");
                return urlMapaCalor;
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Gera URL Mapa de Calor]: Erro");
                throw;
            }
            finally
            {
                Log.Information("[Gera URL Mapa de Calor]: Finalizado");
            }
        }

        private static eFormatoValor GetFormatoNumerico(eTipoSelecao tipoMapa, Database virtualDatabase)
        {
            IElemento elemento = ElementoFactory.GetElemento(tipoMapa, virtualDatabase);
            // Any EstiloTotalColuna other than the enum's default value selects Numerico; only the
            // default yields Dinheiro.
            if (elemento.EstiloTotalColuna != default(eEstiloTotalColuna))
            {
                return eFormatoValor.Numerico;
            }
            else 
            {
                return eFormatoValor.Dinheiro;
            }
        }

        private static string GetNomeTipo(eTipoSelecao tipoMapa, Database virtualDatabase)
        {
            IElemento elemento = ElementoFactory.GetElemento(tipoMapa, virtualDatabase);
            return elemento.NomeSingular;
        }


    }
}
