/*
 * Prepares the Fotografe help page. It reads an HTML template from the help folder under the
 * user's application data and replaces $filtros$ with the filters as JSON and $tipo$ with the
 * chosen type's plural. It then writes the result to a temporary file and returns that path with
 * the step number appended as passo.
 */
using Cyreren.Core.Model;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Cyreren.Analises.Model.Pesquisas
{
    public class Fotografe : iPesquisa
    {
        public enum PassoAjudaFotografe
        {
            TelaInicial = 1,
            DataBloqueadas,
            FiltrosPrimariosSelecionados,
            TipoSelecionado
        }

        public static string RetornaHtmlHelp(PassoAjudaFotografe passo, DateTime periodoInicial, DateTime periodoFinal, List<Filtro> filtros1, eTipoColuna? tipo, List<Tipo> tipos)
        {
            const string NomeArquivoAjuda = "fotografe.html";
            const string NomePastaAjuda = "help\\";

            string pastaAnalises = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Cyreren\\Análises\\";
            string caminho = pastaAnalises + NomePastaAjuda + NomeArquivoAjuda;
            string caminhoTemp = pastaAnalises + NomePastaAjuda + "fotografe_temp.html";

            string filtros = Help.JsonDeFiltros(filtros1, tipos);
            // A null type puts an empty string in place of $tipo$; a type missing from tipos makes
            // First throw.
            string tipoSelecionado = tipo == null ? "" : tipos.First(t => t.TipoColuna == tipo).DescricaoPlural;

            string conteudo = File.ReadAllText(caminho).Replace("$filtros$", filtros).Replace("$tipo$", tipoSelecionado);
            File.WriteAllText(caminhoTemp, conteudo);

            // The enum starts at 1, so FiltrosPrimariosSelecionados yields
            // "...fotografe_temp.html?passo=3".
            return $"{caminhoTemp}?passo={(int)passo}";
        }
    }
}
