/*
 * Builds the help page for the ranking search at a given step. It reads the ranking HTML template
 * from the application data folder, fills "$filtros$" with the JSON of the filters and "$tipo$"
 * with the plural name of the chosen type, and writes the result to a temporary copy. It then
 * returns that copy's path with the step number appended.
 */
using Cyreren.Core.Model;
using Cyreren.Core.Helpers;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using System.IO;

namespace Cyreren.Analises.Model.Pesquisas
{
    public class Ranking : iPesquisa
    {
        public static String RetornaHtmlHelp(PassoAjudaRanking passo, DateTime periodoInicial, DateTime periodoFinal, List<Filtro> filtros, eTipoColuna? tipo, Decimal curvaFaixa1, Decimal curvaFaixa2, List<Tipo> tipos)
        {
            String caminho = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Cyreren\\Análises\\";
            String caminhoArquivoBase = caminho + "help\\ranking.html"; //Caminho do arquivo explicações
            String caminhoArquivoTemporario = caminho + "help\\ranking_temp.html"; //Caminho do arquivo explicações

            String filtrosJson = Help.JsonDeFiltros(filtros, tipos);

            // A null type gives an empty name. A type missing from tipos makes First throw.
            String nomeTipo = tipo == null ? "" : tipos.First(t => t.TipoColuna == tipo).DescricaoPlural;

            String arquivo = File.ReadAllText(caminhoArquivoBase).Replace("$filtros$", filtrosJson).Replace("$tipo$", nomeTipo);

            File.WriteAllText(caminhoArquivoTemporario, arquivo);

            // For example, the TipoSelecionado step returns the path of ranking_temp.html followed
            // by "?passo=4".
            return string.Format("{0}?passo={1}", caminhoArquivoTemporario, (int)passo); //Arguimentos passados para a página html
        }

        #region Enumeradores
        public enum PassoAjudaRanking
        {
            TelaInicial = 1,
            DataBloqueadas = 2,
            FiltrosPrimariosSelecionados = 3,
            TipoSelecionado = 4
        }
        #endregion

    }
}
