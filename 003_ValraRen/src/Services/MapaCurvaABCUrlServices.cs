/*
 * Prepares a self-contained copy of the ABC-curve client map in an exclusive temporary folder and
 * returns a file URI to its page. The clients are loaded first, using the A, B and C class limits.
 * Then the module's static files are copied into the folder and the client list is written beside
 * them as dados.json. Finally mapa.html is addressed with eight query parameters that carry the
 * database's plural names for each quantity and value type. Logging and rethrow follow the same
 * start, success, error and finish pattern as the other map URL services.
 */
using Newtonsoft.Json;
using ValraRen.Helpers;
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers;
using Cyreren.Services;
using Cyreren.Services.Model;
using Serilog;
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;

namespace ValraRen.Services
{
    public static class MapaCurvaABCUrlServices
    {
        public static async Task<Uri> GetUrlMapaCurvaABCAsync(Database database, eTipoSelecao classificarPor, int classeA, int classeB, int classeC) 
        {
            // This check runs before the first log line, so a null database throws without any
            // start or finish message.
            if (database == null)
            {
                throw new ArgumentNullException(nameof(database));
            }

            Log.Information("[Gera URL Mapa de Curva ABC]: Iniciando");
            try
            {
                List<MapaCurvaABCCliente> clientesMapa = await MapaCurvaABCCliente.ListaAsync(database, classificarPor, classeA, classeB, classeC);

                string diretorioTemporario = PastasPadrao.GetPastaTemporariaExclusiva();
                // Copying happens before the JSON is written, so the dados.json written next is
                // the one left in the folder.
                CopiaArquivos(diretorioTemporario);

                CriaJson(clientesMapa, diretorioTemporario);

                string caminhoArquivoMapaCurvaABC = Path.Combine(diretorioTemporario, "mapa.html");

                // Keys are the parameter names the page receives; each value is the database's
                // plural description for the matching eTipo.
                Dictionary<string, string> parametrosNomes = new Dictionary<string, string> 
                {
                    { "nomeQuilos", database.DescricaoTipoPlural(eTipo.Quilos) },
                    { "nomeLitros", database.DescricaoTipoPlural(eTipo.Litros) },
                    { "nomeMetros", database.DescricaoTipoPlural(eTipo.Metros) },
                    { "nomeValor1", database.DescricaoTipoPlural(eTipo.Valor1) },
                    { "nomeValor2", database.DescricaoTipoPlural(eTipo.Valor2) },
                    { "nomeValor3", database.DescricaoTipoPlural(eTipo.Valor3) },
                    { "nomeValor4", database.DescricaoTipoPlural(eTipo.Valor4) },
                    { "nomeValor5", database.DescricaoTipoPlural(eTipo.Valor5) },
                };

                UrlFactory urlFactory = new UrlFactory(new Uri(caminhoArquivoMapaCurvaABC));
                foreach (var parametroNome in parametrosNomes)
	            {
                    urlFactory.AddParameter(parametroNome.Key, parametroNome.Value);
                }

                Uri urlmapaCurvaABC = urlFactory.GetFullUrl();

                Log.Information("[Gera URL Mapa de Curva ABC]: Gerado com sucesso");
                return urlmapaCurvaABC;
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Gera URL Mapa de Curva ABC]: Erro");
                throw;
            }
            finally
            {
                Log.Information("[Gera URL Mapa de Curva ABC]: Finalizado");
            }
        }

        private static string CriaJson(IEnumerable<ILocalizavel> pontosNoMapa, string diretorioTemporario) 
        {
            string json = JsonConvert.SerializeObject(pontosNoMapa, Formatting.None);
            string caminhoArquivoJson = Path.Combine(diretorioTemporario, "dados.json");
            // The written text is data= followed by the compact serialized list, so the file is
            // not a bare JSON document.
            System.IO.File.WriteAllText(caminhoArquivoJson, "data=" + json);

            return caminhoArquivoJson;
        }

        private static void CopiaArquivos(string diretorioDestino)
        {
            string diretorioMapas = PastasPadrao.GetPastaMapas();
            string diretorioArquivosMapa = Path.Combine(diretorioMapas, "modulos", "mapa_curvaabc_cliente");
            DirectoryHelpers.CopiarDiretorio(diretorioArquivosMapa, diretorioDestino, true);
        }

    }
}
