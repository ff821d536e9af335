/*
 * Builds the Inatividade help page from the inatividade.html template in the help folder under
 * application data. It fills $filtros$ with the filters grouped as JSON and $tipo$ with the
 * selected type's plural. It saves the result to a temporary file and returns that path plus the
 * step as a passo query value.
 */
using Cyreren.Core.Model;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Cyreren.Analises.Model.Pesquisas
{
    public class Inatividade : iPesquisa
    {
        public enum PassoAjudaInatividade
        {
            TelaInicial = 1,
            DataBloqueadas,
            FiltrosPrimariosSelecionados,
            TipoSelecionado
        }

        public static string RetornaHtmlHelp(PassoAjudaInatividade passo, List<Filtro> filtros, eTipoColuna? tipo, List<Tipo> tipos)
        {
            const string NomeArquivoAjuda = "inatividade.html";
            const string NomePastaAjuda = "help\\";

            string pastaAnalises = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\" + "Cyreren\\Análises\\";
            string caminho = pastaAnalises + NomePastaAjuda + NomeArquivoAjuda;
            string caminhoTemp = pastaAnalises + NomePastaAjuda + "inatividade_temp.html";

            string filtrosJson = Help.JsonDeFiltros(filtros, tipos);
            string tipoSelecionado = tipo == null ? "" : tipos.First(t => t.TipoColuna == tipo).DescricaoPlural;

            string conteudo = File.ReadAllText(caminho).Replace("$filtros$", filtrosJson).Replace("$tipo$", tipoSelecionado);
            // The temporary file is overwritten on each call, so it always reflects the latest
            // filters; a missing template makes ReadAllText throw.
            File.WriteAllText(caminhoTemp, conteudo);

            // For example, DataBloqueadas yields passo=2, since the numbering starts at 1.
            return $"{caminhoTemp}?passo={(int)passo}";
        }
    }
}
