/*
 * Builds the help page for the movements search at a given step. It reads an HTML template from
 * the user's application data folder and fills its placeholders with the JSON of the chosen
 * filters and the plural name of the chosen type. It then saves the result as a separate temporary
 * file and returns that file's path with the step number appended.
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
    public class Movimentos : iPesquisa
    {
        public static String RetornaHtmlHelp(PassoAjudaMovimentos passo, DateTime periodoInicial, DateTime periodoFinal, List<Filtro> filtros, eTipoColuna? tipo, List<Tipo> tipos)
        {
            String caminho = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Cyreren\\Análises\\";
            String caminhoArquivoBase = caminho + "help\\movimentos.html"; //Caminho do arquivo explicações
            String caminhoArquivoTemporario = caminho + "help\\movimentos_temp.html"; //Caminho do arquivo explicações

            String filtrosJson = Help.JsonDeFiltros(filtros, tipos);

            // A null type leaves "$tipo$" empty, and a type with no match in tipos makes First
            // throw.
            String nomeTipo = tipo == null ? "" : tipos.First(t => t.TipoColuna == tipo).DescricaoPlural;

            String arquivo = File.ReadAllText(caminhoArquivoBase).Replace("$filtros$", filtrosJson).Replace("$tipo$", nomeTipo);

            // Writing to a separate file overwrites the previous temporary copy on each call,
            // while the template keeps its placeholders for the next call.
            File.WriteAllText(caminhoArquivoTemporario, arquivo);

            return string.Format("{0}?passo={1}", caminhoArquivoTemporario, (int)passo); //Arguimentos passados para a página html
        }

        #region Enumeradores
        public enum PassoAjudaMovimentos
        {
            TelaInicial = 1,
            DataBloqueadas = 2,
            FiltrosPrimariosSelecionados = 3,
            TipoSelecionado = 4
        }
        #endregion

    }
}
