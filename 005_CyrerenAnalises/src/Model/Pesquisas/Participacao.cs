/*
 * Prepares the participation search in two ways. It renders a help page from a stored HTML
 * template that has two filter placeholders. It also builds the SQL text for the search, summing
 * sales values, profitability and quantities per period. The query joins only the tables that the
 * chosen filters need, restricts rows to the chosen period and to the filter IDs, and groups the
 * sums by day or by month. The choice depends on whether the period falls inside one calendar
 * month.
 */
using Cyreren.Core.Model;
using Cyreren.Core.Helpers;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.IO;

namespace Cyreren.Analises.Model.Pesquisas
{
    public class Participacao : iPesquisa
    {
        #region Propriedades
        public Boolean TodasVendas { get; set; } //Bool para indicar se será pesquisado todas as vendas, significa que os filtros primários não serão selecionáveis 
        public DateTime PeriodoInicial { get; set; } //Periodo inicial para a pesquisa
        public DateTime PeriodoFinal { get; set; } //Periodo final para a pesquisa
        public List<Filtro> Filtros { get; set; } //Filtros Primarios
        #endregion Propriedades

        /// <summary>
        /// Works like the other searches' help builders, except that it takes two filter lists and
        /// takes no type. The first list fills "$filtros1$" and the second fills "$filtros2$" in
        /// the template. The result is written to participacao_temp.html, and the path is returned
        /// with "?passo=" and the step's integer value.
        /// </summary>
        public static String RetornaHtmlHelp(PassoAjudaParticipacao passo, DateTime periodoInicial, DateTime periodoFinal, List<Filtro> filtros1, List<Filtro> filtros2, List<Tipo> tipos)
        {
            String caminho = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Cyreren\\Análises\\";
            String caminhoArquivo = caminho + "help\\participacao.html"; //Caminho do arquivo explicações
            String caminhoTemporario = caminho + "help\\participacao_temp.html"; //Caminho do arquivo explicações

            String filtrosJson1 = Help.JsonDeFiltros(filtros1, tipos);
            String filtrosJson2 = Help.JsonDeFiltros(filtros2, tipos);

            // Replace swaps every occurrence of each placeholder. A template without a placeholder
            // is returned unchanged for that list.
            String arquivo = File.ReadAllText(caminhoArquivo).Replace("$filtros1$", filtrosJson1).Replace("$filtros2$", filtrosJson2);

            File.WriteAllText(caminhoTemporario, arquivo);

            return string.Format("{0}?passo={1}", caminhoTemporario, (int)passo);                                          //Arguimentos passados para a página html
        }

        #region Métodos
        /// <summary>
        /// Assembles the query line by line, in four parts: the SELECT, the joins, the WHERE and
        /// the GROUP BY/ORDER BY. The filter flags are computed before any conditional joins are
        /// added, so each join and its matching IN clause are driven by the same flag. Filters of
        /// the same type are combined with IN, so they act as alternatives. Different types are
        /// chained with AND, so a row must satisfy all of them. A null filtros makes the first
        /// Exists call throw.
        /// </summary>
        public static String RetornaQueryPesquisa(DateTime periodoInicial, DateTime periodoFinal, List<Filtro> filtros)
        {
            StringBuilder str = new StringBuilder();

            // A period that starts and ends in the same month of the same year returns daily rows
            // with an extra 'Dia' column. Any longer period returns one row per year and month.
            // The same month in two different years fails the Year test and gets monthly rows.
            // This test must stay identical to the one before the GROUP BY, or the selected
            // columns would not match the grouping.
            if (periodoInicial.Year == periodoFinal.Year && periodoInicial.Month == periodoFinal.Month)
            {
                str.AppendLine("Select distinct strftime('%Y', Emissao)'Ano', strftime('%m', Emissao)'Mes', strftime('%d', Emissao)'Dia', Sum(Valor)'Valor', Sum(Rentabilidade)'Rentab' ,Sum(Quantidade)'Quantidade' , Sum(Litros)'Litros', Sum(Quilos)'Quilos' , Sum (Metros)'Metros' from Venda");
            }
            else
            {
                str.AppendLine("Select distinct strftime('%Y', Emissao)'Ano', strftime('%m', Emissao)'Mes', Sum(Valor)'Valor', Sum(Rentabilidade)'Rentab' ,Sum(Quantidade)'Quantidade' , Sum(Litros)'Litros' , Sum(Quilos)'Quilos' , Sum (Metros)'Metros' from Venda");
            }
            // Venda, VendaProduto, Cliente and Produto are always joined. Client and product
            // filters therefore need no join of their own, and the sums are taken over sale
            // product rows.
            str.AppendLine("Inner Join VendaProduto on Venda.Id = VendaProduto.VendaID ");
            str.AppendLine("Inner Join Cliente on Venda.ClienteID = Cliente.ID");
            str.AppendLine("Inner Join Produto on VendaProduto.ProdutoID = Produto.ID");

            // One flag per filter type decides both whether its table is joined and whether an
            // "IN" condition is added for it. A new filter type needs a flag, a join if its table
            // is not already present, and a condition.
            Boolean filtrarPor_CNPJ_Cliente = filtros.Exists(f => f.Tipo == eTipoColuna.Cliente);
            Boolean filtrarPor_Estado = filtros.Exists(f => f.Tipo == eTipoColuna.Estado);
            Boolean filtrarPor_Cidade = filtros.Exists(f => f.Tipo == eTipoColuna.Cidade);
            Boolean filtrarPor_Regiao = filtros.Exists(f => f.Tipo == eTipoColuna.Regiao);
            Boolean filtrarPor_Gerente = filtros.Exists(f => f.Tipo == eTipoColuna.Gerente);
            Boolean filtrarPor_Representante = filtros.Exists(f => f.Tipo == eTipoColuna.Representante);
            Boolean filtrarPor_Canal = filtros.Exists(f => f.Tipo == eTipoColuna.Canal);
            Boolean filtrarPor_Segmento = filtros.Exists(f => f.Tipo == eTipoColuna.Segmento);
            Boolean filtrarPor_Coringa = filtros.Exists(f => f.Tipo == eTipoColuna.Coringa);
            Boolean filtrarPor_Filial = filtros.Exists(f => f.Tipo == eTipoColuna.Filial);
            Boolean filtrarPor_Produto = filtros.Exists(f => f.Tipo == eTipoColuna.Produto);
            Boolean filtrarPor_Linha = filtros.Exists(f => f.Tipo == eTipoColuna.Linha);
            Boolean filtrarPor_Grupo = filtros.Exists(f => f.Tipo == eTipoColuna.Grupo);
            Boolean filtrarPor_Subgrupo = filtros.Exists(f => f.Tipo == eTipoColuna.Subgrupo);
            Boolean filtrarPor_Marca = filtros.Exists(f => f.Tipo == eTipoColuna.Marca);

            // Estado is reached only through Cidade, so both tables are joined when either filter
            // is present. Because the joins are inner joins, sales whose client has no matching
            // city or state drop out only when one of these filters is used.
            if (filtrarPor_Estado || filtrarPor_Cidade)
            {
                str.AppendLine("Inner Join Cidade on Cliente.CidadeID = Cidade.ID");
                str.AppendLine("Inner Join Estado On Cidade.EstadoID = Estado.ID");
            }

            if (filtrarPor_Regiao)
            {
                str.AppendLine("Inner join Regiao on Venda.RegiaoID = Regiao.ID");
            }

            if (filtrarPor_Gerente)
            {
                str.AppendLine("Inner join Gerente on Venda.GerenteID = Gerente.ID");
            }

            if (filtrarPor_Representante)
            {
                str.AppendLine("Inner join Representante on Venda.RepresentanteID = Representante.ID");
            }

            if (filtrarPor_Canal)
            {
                str.AppendLine("Inner Join Canal on Venda.CanalID = Canal.ID");
            }

            if (filtrarPor_Segmento)
            {
                str.AppendLine("Inner Join Segmento on Venda.SegmentoID = Segmento.ID");
            }

            if (filtrarPor_Coringa)
            {
                str.AppendLine("Inner Join Coringa on Venda.CoringaID = Coringa.ID");
            }

            if (filtrarPor_Filial)
            {
                str.AppendLine("Inner Join Filial on Venda.FilialID = Filial.ID");
            }

            // Line, group, subgroup and brand hang off Produto, not Venda, so they join through
            // the product of each sale item.
            if (filtrarPor_Linha)
            {
                str.AppendLine("Inner Join Linha on Produto.LinhaID = Linha.ID");
            }

            if (filtrarPor_Grupo)
            {
                str.AppendLine("Inner Join Grupo on Produto.GrupoID = Grupo.ID");
            }

            if (filtrarPor_Subgrupo)
            {
                str.AppendLine("Inner Join Subgrupo on Produto.SubgrupoID = Subgrupo.ID");
            }

            if (filtrarPor_Marca)
            {
                str.AppendLine("Inner Join Marca on Produto.MarcaID = Marca.ID");
            }

            String dataInicial = Utils.RetornaStringDeData(periodoInicial);
            String dataFinal = Utils.RetornaStringDeData(periodoFinal);


            // The period condition always comes first, so every filter condition below can begin
            // with "AND".
            str.AppendLine("Where");
            // Date() reduces Emissao to its date part, and BETWEEN includes both ends. Sales on
            // the last day of the period are therefore counted.
            str.AppendLine("(Date(Venda.Emissao) Between '" + dataInicial + "' AND '" + dataFinal + "')");

            // When the list is empty, only the period condition applies. In that case the sums
            // cover every sale in the period.
            if (filtros.Count > 0)
            {
                if (filtrarPor_Filial)
                {
                    // The IDs of all filters of one type are joined with commas. For example,
                    // filial filters with IDs 2 and 5 produce "AND Filial.ID IN (2,5)".
                    str.AppendLine("AND Filial.ID IN (" + String.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Filial).Select(s => s.Id).ToArray()) + ")");
                }

                if (filtrarPor_Estado)
                {
                    str.AppendLine("AND Estado.ID IN (" + String.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Estado).Select(s => s.Id).ToArray()) + ")");
                }

                if (filtrarPor_Cidade)
                {
                    str.AppendLine("AND Cidade.ID IN (" + String.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Cidade).Select(s => s.Id).ToArray()) + ")");
                }

                if (filtrarPor_Gerente)
                {
                    str.AppendLine("AND Gerente.ID IN (" + String.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Gerente).Select(s => s.Id).ToArray()) + ")");
                }

                if (filtrarPor_Coringa)
                {
                    str.AppendLine("AND Coringa.ID IN (" + String.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Coringa).Select(s => s.Id).ToArray()) + ")");
                }

                if (filtrarPor_Representante)
                {
                    str.AppendLine("AND Representante.ID IN (" + String.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Representante).Select(s => s.Id).ToArray()) + ")");
                }


                // The flag is named after CNPJ, but the condition matches Cliente.ID against the
                // filter IDs.
                if (filtrarPor_CNPJ_Cliente)
                {
                    str.AppendLine("AND Cliente.ID IN (" + String.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Cliente).Select(s => s.Id).ToArray()) + ")");
                }

                if (filtrarPor_Canal)
                {
                    str.AppendLine("AND Canal.ID IN (" + String.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Canal).Select(s => s.Id).ToArray()) + ")");
                }

                if (filtrarPor_Segmento)
                {
                    str.AppendLine("AND Segmento.ID IN (" + String.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Segmento).Select(s => s.Id).ToArray()) + ")");
                }

                // Produto is always joined, so the product condition needs no conditional join
                // above.
                if (filtrarPor_Produto)
                {
                    str.AppendLine("AND Produto.ID IN (" + String.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Produto).Select(s => s.Id).ToArray()) + ")");
                }

                if (filtrarPor_Linha)
                {
                    str.AppendLine("AND Linha.ID IN (" + String.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Linha).Select(s => s.Id).ToArray()) + ")");
                }

                if (filtrarPor_Grupo)
                {
                    str.AppendLine("AND Grupo.ID IN (" + String.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Grupo).Select(s => s.Id).ToArray()) + ")");
                }

                if (filtrarPor_Subgrupo)
                {
                    str.AppendLine("AND Subgrupo.ID IN (" + String.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Subgrupo).Select(s => s.Id).ToArray()) + ")");
                }

                if (filtrarPor_Marca)
                {
                    str.AppendLine("AND Marca.ID IN (" + String.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Marca).Select(s => s.Id).ToArray()) + ")");
                }

                if (filtrarPor_Regiao)
                {
                    str.AppendLine("AND Regiao.ID IN (" + String.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Regiao).Select(s => s.Id).ToArray()) + ")");
                }
            }
            // The grouping mirrors the columns chosen at the start. Ordering uses the same
            // expressions, so rows come out in chronological order by year, month and, when
            // present, day.
            if (periodoInicial.Year == periodoFinal.Year && periodoInicial.Month == periodoFinal.Month)
            {
                str.AppendLine("group by strftime('%Y', Emissao),strftime('%m', Emissao), strftime('%d', Emissao) order by strftime('%Y', Emissao),strftime('%m', Emissao), strftime('%d', Emissao) ");
            }
            else
            {
                str.AppendLine("group by strftime('%Y', Emissao),strftime('%m', Emissao) order by strftime('%Y', Emissao),strftime('%m', Emissao) ");
            }


            return str.ToString();
        }
        #endregion Métodos

        #region Enumeradores
        /// <summary>
        /// The integer values are what the help page receives in "passo", so renumbering them
        /// changes which step the page shows.
        /// </summary>
        public enum PassoAjudaParticipacao
        {
            TelaInicial = 1,
            DataBloqueadas = 2,
            FiltrosPrimariosSelecionados = 3,
            FiltrosSecundariosIniciados = 4,
            FiltrosSecundariosSelecionados = 5
        }
        #endregion
    }
}
