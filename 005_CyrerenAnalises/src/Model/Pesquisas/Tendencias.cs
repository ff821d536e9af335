/*
 * Defines a per-element record of purchase trends and builds the help page for the trends search.
 * The help method reads the trends HTML template and fills its filter and type placeholders. It
 * then saves a temporary copy and returns that copy's path with the step number.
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
    public class Tendencias : iPesquisa
    {
        #region structs

        /// <summary>
        /// Holds, for one element identified by ElementoID and ElementoValor, its purchase
        /// frequency in days and its number of purchases. It also holds the averages of value,
        /// profitability, quantity, litres, kilos and metres, along with the date, day difference
        /// and amounts of the last sale. Because this is a struct, an item read from a list is a
        /// copy, so changing its properties does not update the list entry. MediaQuantidade is an
        /// Int32, so it cannot hold a fractional average.
        /// </summary>
        public struct TendenciaElemento
        {
            public Int32 ElementoID { get; set; }
            public String ElementoValor { get; set; }
            public Int32 FrequenciaDias { get; set; }
            public Int32 QuantidadeCompras { get; set; }
            public Decimal MediaVendas { get; set; }
            public Decimal MediaRentabilidade { get; set; }
            public Int32 MediaQuantidade { get; set; }
            public Double MediaLitros { get; set; }
            public Double MediaQuilos { get; set; }
            public Double MediaMetros { get; set; }
            public DateTime UltimaVenda { get; set; }
            public Int32 DiferencaDias { get; set; }
            public Decimal UltimoValor { get; set; }
            public Decimal UltimaRentabilidade { get; set; }
            public Int32 UltimaQuantidade { get; set; }
            public Double UltimoLitros { get; set; }
            public Double UltimoQuilos { get; set; }
            public Double UltimoMetros { get; set; }
        }

        #endregion

        public static String RetornaHtmlHelp(PassoAjudaTendencias passo, DateTime periodoInicial, DateTime periodoFinal, List<Filtro> filtros, eTipoColuna? tipo, List<Tipo> tipos)
        {
            String caminho = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Cyreren\\Análises\\";
            String caminhoArquivoBase = caminho + "help\\tendencias.html"; //Caminho do arquivo explicações
            String caminhoArquivoTemporario = caminho + "help\\tendencias_temp.html"; //Caminho do arquivo explicações

            String filtrosJson = Help.JsonDeFiltros(filtros, tipos);

            // A null type gives an empty "$tipo$", while a type absent from tipos makes First
            // throw.
            String nomeTipo = tipo == null ? "" : tipos.First(t => t.TipoColuna == tipo).DescricaoPlural;

            String arquivo = File.ReadAllText(caminhoArquivoBase).Replace("$filtros$", filtrosJson).Replace("$tipo$", nomeTipo);

            File.WriteAllText(caminhoArquivoTemporario, arquivo);

            // For example, the FiltrosPrimariosSelecionados step returns the temporary file's path
            // followed by "?passo=3".
            return string.Format("{0}?passo={1}", caminhoArquivoTemporario, (int)passo); //Arguimentos passados para a página html
        }

        #region Enumeradores
        public enum PassoAjudaTendencias
        {
            TelaInicial = 1,
            DataBloqueadas = 2,
            FiltrosPrimariosSelecionados = 3,
            TipoSelecionado = 4
        }
        #endregion

    }
}
