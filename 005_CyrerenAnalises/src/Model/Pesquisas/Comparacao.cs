/*
 * Produces the help page and the SQLite-style SQL text for a period comparison of sales.
 * RetornaHtmlHelp reads a help HTML template from the user's application data folder and fills in
 * two JSON filter sets. It writes the result to a temporary copy and returns that path with the
 * help step as a query string. RetornaQueryPesquisa builds a query that sums sales measures per
 * day when the period lies in one calendar month, and per month otherwise. It joins only the
 * tables the filters need and restricts rows by filter ids. The two methods share no state and can
 * be called in any order.
 */
using Cyreren.Core.Model;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;

namespace Cyreren.Analises.Model.Pesquisas
{
    public class Comparacao : iPesquisa
    {
        /// <summary>
        /// Numbering starts at 1, so the values run from 1 to 5. RetornaHtmlHelp sends the value to
        /// the help page as an integer.
        /// </summary>
        public enum PassoAjudaComparacao
        {
            TelaInicial = 1,
            DataBloqueadas,
            FiltrosPrimariosSelecionados,
            FiltrosSecundariosIniciados,
            FiltrosSecundariosSelecionados
        }

        /// <summary>
        /// Both filter lists are serialized against the same tipos list. Every call overwrites the
        /// temporary file. For FiltrosPrimariosSelecionados the result ends in
        /// "help\comparacao_temp.html?passo=3".
        /// </summary>
        public static string RetornaHtmlHelp(PassoAjudaComparacao passo, DateTime periodoInicial, DateTime periodoFinal,
            List<Filtro> filtros1, List<Filtro> filtros2, List<Tipo> tipos)
        {
            // The folder path ends with a backslash, so the help file names below can be appended
            // directly.
            var pastaDaAplicacao = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\\Cyreren\\Análises\\";
            var caminhoArquivo = pastaDaAplicacao + @"help\comparacao.html";
            var caminhoArquivoTemp = pastaDaAplicacao + @"help\comparacao_temp.html";
            var jsonDeFiltros1 = Help.JsonDeFiltros(filtros1, tipos);
            var jsonDeFiltros2 = Help.JsonDeFiltros(filtros2, tipos);
            // Replace substitutes every occurrence of each placeholder. A template without a
            // placeholder passes through unchanged. File.ReadAllText throws if the template is
            // absent.
            var htmlData1 = File.ReadAllText(caminhoArquivo)
                .Replace("$filtros1$", jsonDeFiltros1)
                .Replace("$filtros2$", jsonDeFiltros2);
            // Writing to a separate file leaves the template's placeholders intact for the next
            // call.
            File.WriteAllText(caminhoArquivoTemp, htmlData1);
            return String.Format("{0}?passo={1}", caminhoArquivoTemp, (int)passo);
        }
        /// <summary>
        /// Returns only the SQL text. Dates and filter ids are concatenated straight into it, so
        /// the query depends on their string forms.
        /// </summary>
        public static string RetornaQueryPesquisa(DateTime periodoInicial, DateTime periodoFinal, List<Filtro> filtros)
        {
            StringBuilder strQuery = new StringBuilder();


            // Only year and month are compared. For example, 5 to 20 March of one year gives daily
            // rows. 31 March to 1 April gives monthly rows, and so does March of two different
            // years.
            if (periodoInicial.Year == periodoFinal.Year && periodoInicial.Month == periodoFinal.Month)
            {
                // Day granularity adds a Dia column. Ano, Mes and Dia are zero-padded text from
                // strftime, not numbers.
                strQuery.AppendLine("Select distinct strftime('%Y', Emissao)'Ano', strftime('%m', Emissao)'Mes', strftime('%d', Emissao)'Dia'  , Sum(Valor)'Valor', Sum(Rentabilidade)'Rentab' " +
                            ",Sum(Quantidade)'Quantidade' , Sum(Litros)'Litros', Sum(Quilos)'Quilos' , Sum (Metros)'Metros' from Venda");
            }
            else
            {
                strQuery.AppendLine("Select distinct strftime('%Y', Emissao)'Ano', strftime('%m', Emissao)'Mes', Sum(Valor)'Valor', Sum(Rentabilidade)'Rentab' " +
                    ",Sum(Quantidade)'Quantidade' , Sum(Litros)'Litros' , Sum(Quilos)'Quilos' , Sum (Metros)'Metros' from Venda");
            }
            

            // These three joins are always present. That is why the Cliente and Produto filters
            // below need no joins of their own.
            strQuery.AppendLine("Inner Join VendaProduto on Venda.Id = VendaProduto.VendaID ");
            strQuery.AppendLine("Inner Join Cliente on Venda.ClienteID = Cliente.ID");
            strQuery.AppendLine("Inner Join Produto on VendaProduto.ProdutoID = Produto.ID");

            // Each flag is computed once and drives two things: whether a join is added and
            // whether an IN clause is added, so both stay in step.
            var cliente = filtros.Exists(f => f.Tipo == eTipoColuna.Cliente);
            var cidade = filtros.Exists(f => f.Tipo == eTipoColuna.Cidade);
            var estado = filtros.Exists(f => f.Tipo == eTipoColuna.Estado);
            var regiao = filtros.Exists(f => f.Tipo == eTipoColuna.Regiao);
            var gerente = filtros.Exists(f => f.Tipo == eTipoColuna.Gerente);
            var representante = filtros.Exists(f => f.Tipo == eTipoColuna.Representante);
            var canal = filtros.Exists(f => f.Tipo == eTipoColuna.Canal);
            var segmento = filtros.Exists(f => f.Tipo == eTipoColuna.Segmento);
            var coringa = filtros.Exists(f => f.Tipo == eTipoColuna.Coringa);
            var filial = filtros.Exists(f => f.Tipo == eTipoColuna.Filial);
            var produto = filtros.Exists(f => f.Tipo == eTipoColuna.Produto);
            var linha = filtros.Exists(f => f.Tipo == eTipoColuna.Linha);
            var grupo = filtros.Exists(f => f.Tipo == eTipoColuna.Grupo);
            var subgrupo = filtros.Exists(f => f.Tipo == eTipoColuna.Subgrupo);
            var marca = filtros.Exists(f => f.Tipo == eTipoColuna.Marca);

            // A city filter and a state filter both bring in Cidade and Estado, because Estado is
            // reached only through Cidade.
            if (estado || cidade)
            {
                strQuery.AppendLine("Inner Join Cidade on Cliente.CidadeID = Cidade.ID");
                strQuery.AppendLine("Inner Join Estado On Cidade.EstadoID = Estado.ID");
            }
                

            if (regiao)
            {
                // Regiao, like the joins that follow up to Filial, hangs off Venda directly rather
                // than off Cliente.
                strQuery.AppendLine("Inner join Regiao on Venda.RegiaoID = Regiao.ID");
            }
                

            if (gerente)
            {
                strQuery.AppendLine("Inner join Gerente on Venda.GerenteID = Gerente.ID");
            }
                

            if (representante)
            {
                strQuery.AppendLine("Inner join Representante on Venda.RepresentanteID = Representante.ID");
            }
                

            if (canal)
            {
                strQuery.AppendLine("Inner Join Canal on Venda.CanalID = Canal.ID");
            }
                

            if (segmento)
            {
                strQuery.AppendLine("Inner Join Segmento on Venda.SegmentoID = Segmento.ID");
            }
                

            if (coringa)
            {
                strQuery.AppendLine("Inner Join Coringa on Venda.CoringaID = Coringa.ID");
            }
                

            if (filial)
            {
                strQuery.AppendLine("Inner Join Filial on Venda.FilialID = Filial.ID");
            }
                

            // Linha, Grupo, Subgrupo and Marca are reached through Produto, which is already
            // joined above.
            if (linha)
            {
                strQuery.AppendLine("Inner Join Linha on Produto.LinhaID = Linha.ID");
            }
                

            if (grupo)
            {
                strQuery.AppendLine("Inner Join Grupo on Produto.GrupoID = Grupo.ID");
            }
                

            if (subgrupo)
            {
                strQuery.AppendLine("Inner Join Subgrupo on Produto.SubgrupoID = Subgrupo.ID");
            }
                

            if (marca)
            {
                strQuery.AppendLine("Inner Join Marca on Produto.MarcaID = Marca.ID");
            }

            // The formatted dates go inside quotes in a BETWEEN on Date(Venda.Emissao). The range
            // is therefore inclusive at both ends and ignores the time of day.
            var strDataInicial = Utils.RetornaStringDeData(periodoInicial);
            var strDataFinal = Utils.RetornaStringDeData(periodoFinal);
            strQuery.AppendLine("Where");
            strQuery.AppendLine("(Date(Venda.Emissao) Between '" + strDataInicial + "' AND '" + strDataFinal + "') ");

            // With an empty list, only the date range restricts the query. Each type present adds
            // its own AND clause, so different types narrow the result together.
            if (filtros.Count > 0)
            {
                if (filial)
                {
                    // Ids of the same type are joined with commas, so any of them matches. For
                    // example, ids 3 and 7 yield "AND Filial.ID IN (3,7)".
                    strQuery.AppendLine("AND Filial.ID IN (" + string.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Filial).Select(s => s.Id).ToArray()) + ")");
                }

                if (estado)
                {
                    strQuery.AppendLine("AND Estado.ID IN (" + string.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Estado).Select(s => s.Id).ToArray()) + ")");
                }

                if (cidade)
                {
                    strQuery.AppendLine("AND Cidade.ID IN (" + string.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Cidade).Select(s => s.Id).ToArray()) + ")");
                }

                if (gerente)
                {
                    strQuery.AppendLine("AND Gerente.ID IN (" + string.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Gerente).Select(s => s.Id).ToArray()) + ")");
                }

                if (coringa)
                {
                    strQuery.AppendLine("AND Coringa.ID IN (" + string.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Coringa).Select(s => s.Id).ToArray()) + ")");
                }

                if (representante)
                {
                    strQuery.AppendLine("AND Representante.ID IN (" + string.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Representante).Select(s => s.Id).ToArray()) + ")");
                }

                if (cliente)
                {
                    // Cliente needs no conditional join because it is always joined above.
                    strQuery.AppendLine("AND Cliente.ID IN (" + string.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Cliente).Select(s => s.Id).ToArray()) + ")");
                }

                if (canal)
                {
                    strQuery.AppendLine("AND Canal.ID IN (" + string.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Canal).Select(s => s.Id).ToArray()) + ")");
                }

                if (segmento)
                {
                    strQuery.AppendLine("AND Segmento.ID IN (" + string.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Segmento).Select(s => s.Id).ToArray()) + ")");
                }

                if (produto)
                {
                    // Produto is likewise always joined, so only the IN clause is added here.
                    strQuery.AppendLine("AND Produto.ID IN (" + string.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Produto).Select(s => s.Id).ToArray()) + ")");
                }

                if (linha)
                {
                    strQuery.AppendLine("AND Linha.ID IN (" + string.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Linha).Select(s => s.Id).ToArray()) + ")");
                }

                if (grupo)
                {
                    strQuery.AppendLine("AND Grupo.ID IN (" + string.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Grupo).Select(s => s.Id).ToArray()) + ")");
                }

                if (subgrupo)
                {
                    strQuery.AppendLine("AND Subgrupo.ID IN (" + string.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Subgrupo).Select(s => s.Id).ToArray()) + ")");
                }

                if (marca)
                {
                    strQuery.AppendLine("AND Marca.ID IN (" + string.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Marca).Select(s => s.Id).ToArray()) + ")");
                }

                if (regiao)
                {
                    strQuery.AppendLine("AND Regiao.ID IN (" + string.Join(",", filtros.Where(u => u.Tipo == eTipoColuna.Regiao).Select(s => s.Id).ToArray()) + ")");
                }
            }

            // This condition must match the one that chose the SELECT. That way the GROUP BY and
            // ORDER BY cover exactly the Ano, Mes and, when present, Dia columns.
            if (periodoInicial.Year == periodoFinal.Year && periodoInicial.Month == periodoFinal.Month)
            {
                strQuery.AppendLine("group by strftime('%Y', Emissao),strftime('%m', Emissao), strftime('%d', Emissao) order by strftime('%Y', Emissao),strftime('%m', Emissao), strftime('%d', Emissao) ");
            }
            else
            {
                strQuery.AppendLine("group by strftime('%Y', Emissao),strftime('%m', Emissao) order by strftime('%Y', Emissao),strftime('%m', Emissao) ");
            }


            // The text has one clause per line and ends with a line break from the last
            // AppendLine.
            return strQuery.ToString();
        }
    }
}
