/*
 * Builds the data for a sales evolution chart from a SQLite database through Dapper.
 * RetornaElementosPesquisa sums sales measures per date bucket over the chosen period and over the
 * same period a year earlier. A bucket is a day when both ends fall in one calendar month, and a
 * month otherwise. The filter list decides which lookup tables are joined and which IN conditions
 * are added. After the query, missing buckets of the current period are filled with zero rows and
 * the list is sorted by date. RetornaHtmlHelp separately fills the help page template with the
 * filters as JSON and returns the path of the written copy.
 */
using Dapper;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Cyreren.Core;
using Cyreren.Core.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text;

namespace Cyreren.Analises.Model.Pesquisas
{
    public class Evolucao : iPesquisa
    {
        /// <summary>
        /// The help page receives these as the passo query value, so the integer values matter, not
        /// the names.
        /// </summary>
        public enum PassoAjudaEvolucao
        {
            TelaInicial = 1,
            DataBloqueadas = 2,
            FiltrosSelecionados = 3
        }

        public static string RetornaHtmlHelp(PassoAjudaEvolucao passo, DateTime periodoInicial, DateTime periodoFinal, List<Filtro> filtros, List<Tipo> tipos)
        {
            // Help files live under the user's roaming application data folder, and the path is
            // joined with backslashes.
            string localAppData = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + @"\Cyreren\Análises\";

            string caminho_original = localAppData + @"help\evolucao.html";

            string caminho_temporario = localAppData + @"help\evolucao_temp.html";

            string json = Help.JsonDeFiltros(filtros, tipos);

            // Every occurrence of $filtros$ in the template is replaced with the filter JSON;
            // File.ReadAllText throws if the template file is absent.
            string html = File.ReadAllText(caminho_original).Replace("$filtros$", json);

            // The same temp file is overwritten on each call, so it only holds the filters of the
            // latest call.
            File.WriteAllText(caminho_temporario, html);

            // For example, FiltrosSelecionados yields the temp path followed by "?passo=3".
            return string.Format("{0}?passo={1}", caminho_temporario, (int)passo);
        }

        public static List<EvolucaoItem> RetornaElementosPesquisa(DateTime periodoInicial, DateTime periodoFinal, List<Filtro> filtros, IDbConnection conexao)
        {
            StringBuilder sql = new StringBuilder();

            DynamicParameters parametros = new DynamicParameters();

            // The sums are aliased to EvolucaoItem's property names so Dapper can map each column
            // to its namesake.
            sql.AppendLine("Select distinct Sum(Valor) 'Valor', Sum(Rentabilidade) 'Rentabilidade', Sum(Quantidade) 'Quantidade',Sum(Litros) 'Litros', Sum(Quilos) 'Quilos', Sum(Metros) 'Metros', ");

            // Daily buckets are used only when both ends share year and month. For example, the
            // 1st to the 20th of one month gives daily rows, while the 25th of one month to the
            // 5th of the next gives monthly rows.
            bool considerarMesmoMes = periodoInicial.Year == periodoFinal.Year && periodoInicial.Month == periodoFinal.Month;

            if (considerarMesmoMes)
            {
                sql.AppendLine("Emissao");
            }
            else
            {
                // SQLite's 'start of month' modifier truncates each date to the first of its
                // month, and the Emissao alias keeps the bucket in the same property.
                sql.Append("date(emissao,'start of month') 'Emissao'");
            }

            // Venda, VendaProduto, Cliente and Produto are always joined, so Cliente and Produto
            // filters need no extra join.
            sql.AppendLine("From Venda");
            sql.AppendLine("Inner Join VendaProduto on Venda.Id = VendaProduto.VendaID");
            sql.AppendLine("Inner Join Cliente on Venda.ClienteID = Cliente.ID");
            sql.AppendLine("Inner Join Produto on VendaProduto.ProdutoID = Produto.ID");
            // Each flag is true when at least one filter of that kind exists. The same flag drives
            // both the optional join below and its IN condition further down, so the two must stay
            // in step or the SQL names a table that was not joined.
            bool consideraCliente = filtros.Exists(f => f.Tipo == eTipoColuna.Cliente);
            bool consideraEstado = filtros.Exists(f => f.Tipo == eTipoColuna.Estado);
            bool consideraCidade = filtros.Exists(f => f.Tipo == eTipoColuna.Cidade);
            bool consideraRegiao = filtros.Exists(f => f.Tipo == eTipoColuna.Regiao);
            bool consideraGerente = filtros.Exists(f => f.Tipo == eTipoColuna.Gerente);
            bool consideraRepresentante = filtros.Exists(f => f.Tipo == eTipoColuna.Representante);
            bool consideraCanal = filtros.Exists(f => f.Tipo == eTipoColuna.Canal);
            bool consideraSegmento = filtros.Exists(f => f.Tipo == eTipoColuna.Segmento);
            bool consideraCoringa = filtros.Exists(f => f.Tipo == eTipoColuna.Coringa);
            bool consideraLoja = filtros.Exists(f => f.Tipo == eTipoColuna.Filial);
            bool consideraProduto = filtros.Exists(f => f.Tipo == eTipoColuna.Produto);
            bool consideraLinha = filtros.Exists(f => f.Tipo == eTipoColuna.Linha);
            bool consideraGrupo = filtros.Exists(f => f.Tipo == eTipoColuna.Grupo);
            bool consideraSubgrupo = filtros.Exists(f => f.Tipo == eTipoColuna.Subgrupo);
            bool consideraFabricante = filtros.Exists(f => f.Tipo == eTipoColuna.Marca);

            // Estado is reached only through Cidade, so a filter on either one joins both tables.
            if (consideraEstado || consideraCidade)
            {
                sql.AppendLine("Inner Join Cidade on Cliente.CidadeID = Cidade.ID");
                sql.AppendLine("Inner Join Estado On Cidade.EstadoID = Estado.ID");
            }

            if (consideraRegiao)
            {
                sql.AppendLine("Inner join Regiao on Venda.RegiaoID = Regiao.ID");
            }

            if (consideraGerente)
            {
                sql.AppendLine("Inner join Gerente on Venda.GerenteID = Gerente.ID");
            }

            if (consideraRepresentante)
            {
                sql.AppendLine("Inner join Representante on Venda.RepresentanteID = Representante.ID");
            }

            if (consideraCanal)
            {
                sql.AppendLine("Inner Join Canal on Venda.CanalID = Canal.ID");
            }

            if (consideraSegmento)
            {
                sql.AppendLine("Inner Join Segmento on Venda.SegmentoID = Segmento.ID");
            }

            if (consideraCoringa)
            {
                sql.AppendLine("Inner Join Coringa on Venda.CoringaID = Coringa.ID");
            }

            if (consideraLoja)
            {
                sql.AppendLine("Inner Join Filial on Venda.FilialID = Filial.ID");
            }

            if (consideraLinha)
            {
                sql.AppendLine("Inner Join Linha on Produto.LinhaID = Linha.ID");
            }

            if (consideraGrupo)
            {
                sql.AppendLine("Inner Join Grupo on Produto.GrupoID = Grupo.ID");
            }

            if (consideraSubgrupo)
            {
                sql.AppendLine("Inner Join Subgrupo on Produto.SubgrupoID = Subgrupo.ID");
            }

            if (consideraFabricante)
            {
                sql.AppendLine("Inner Join Marca on Produto.MarcaID = Marca.ID");
            }

            string strDataInicialAtual = Utils.RetornaStringDeData(periodoInicial);

            string strDataFinalAtual = Utils.RetornaStringDeData(periodoFinal);

            // AddYears(-1) maps a leap day to the 28th of February, so the year-earlier range can
            // be a day shorter at that end.
            string strDataInicialPassado = Utils.RetornaStringDeData(periodoInicial.AddYears(-1));

            string strDataFinalPassado = Utils.RetornaStringDeData(periodoFinal.AddYears(-1));

            sql.AppendLine("Where ");
            // Rows from both ranges come back in one result. The comparison is on text, so
            // Utils.RetornaStringDeData must produce the same form as SQLite's date() for BETWEEN
            // to match.
            sql.AppendLine("((Date(Venda.Emissao) Between @DataInicialAtual AND @DataFinalAtual) or (Date(Venda.Emissao) Between @DataInicialPassado AND @DataFinalPassado)) ");
            parametros.Add("DataInicialAtual", strDataInicialAtual);
            parametros.Add("DataFinalAtual", strDataFinalAtual);
            parametros.Add("DataInicialPassado", strDataInicialPassado);
            parametros.Add("DataFinalPassado", strDataFinalPassado);

            // Within one kind, IDs are OR'd through IN, and different kinds are AND'd together;
            // Dapper expands each array parameter into a value list.
            if (filtros.Count > 0)
            {
                if (consideraLoja)
                {
                    sql.AppendLine("AND Filial.ID IN @Filiais");
                    parametros.Add("Filiais", filtros.Where(u => u.Tipo == eTipoColuna.Filial).Select(s => s.Id).ToArray());
                }

                if (consideraEstado)
                {
                    sql.AppendLine("AND Estado.ID IN @Estados");
                    parametros.Add("Estados", filtros.Where(u => u.Tipo == eTipoColuna.Estado).Select(s => s.Id).ToArray());
                }

                if (consideraCidade)
                {
                    sql.AppendLine("AND Cidade.ID IN @Cidades");
                    parametros.Add("Cidades", filtros.Where(u => u.Tipo == eTipoColuna.Cidade).Select(s => s.Id).ToArray());
                }

                if (consideraGerente)
                {
                    sql.AppendLine("AND Gerente.ID IN @Gerentes");
                    parametros.Add("Gerentes", filtros.Where(u => u.Tipo == eTipoColuna.Gerente).Select(s => s.Id).ToArray());
                }

                if (consideraCoringa)
                {
                    sql.AppendLine("AND Coringa.ID IN @Coringas");
                    parametros.Add("Coringas", filtros.Where(u => u.Tipo == eTipoColuna.Coringa).Select(s => s.Id).ToArray());
                }

                if (consideraRepresentante)
                {
                    sql.AppendLine("AND Representante.ID IN @Representantes");
                    parametros.Add("Representantes", filtros.Where(u => u.Tipo == eTipoColuna.Representante).Select(s => s.Id).ToArray());
                }

                if (consideraCliente)
                {
                    sql.AppendLine("AND Cliente.ID IN @Clientes");
                    parametros.Add("Clientes", filtros.Where(u => u.Tipo == eTipoColuna.Cliente).Select(s => s.Id).ToArray());
                }

                if (consideraCanal)
                {
                    sql.AppendLine("AND Canal.ID IN @Canais");
                    parametros.Add("Canais", filtros.Where(u => u.Tipo == eTipoColuna.Canal).Select(s => s.Id).ToArray());
                }

                if (consideraSegmento)
                {
                    sql.AppendLine("AND Segmento.ID IN @Segmentos");
                    parametros.Add("Segmentos", filtros.Where(u => u.Tipo == eTipoColuna.Segmento).Select(s => s.Id).ToArray());
                }

                if (consideraProduto)
                {
                    sql.AppendLine("AND Produto.ID IN @Produtos");
                    parametros.Add("Produtos", filtros.Where(u => u.Tipo == eTipoColuna.Produto).Select(s => s.Id).ToArray());
                }

                if (consideraLinha)
                {
                    sql.AppendLine("AND Linha.ID IN @Linhas");
                    parametros.Add("Linhas", filtros.Where(u => u.Tipo == eTipoColuna.Linha).Select(s => s.Id).ToArray());
                }

                if (consideraGrupo)
                {
                    sql.AppendLine("AND Grupo.ID IN @Grupos");
                    parametros.Add("Grupos", filtros.Where(u => u.Tipo == eTipoColuna.Grupo).Select(s => s.Id).ToArray());
                }

                if (consideraSubgrupo)
                {
                    sql.AppendLine("AND Subgrupo.ID IN @Subgrupos");
                    parametros.Add("Subgrupos", filtros.Where(u => u.Tipo == eTipoColuna.Subgrupo).Select(s => s.Id).ToArray());
                }

                if (consideraFabricante)
                {
                    sql.AppendLine("AND Marca.ID IN @Marcas");
                    parametros.Add("Marcas", filtros.Where(u => u.Tipo == eTipoColuna.Marca).Select(s => s.Id).ToArray());
                }

                if (consideraRegiao)
                {
                    sql.AppendLine("AND Regiao.ID IN @Regioes");
                    parametros.Add("Regioes", filtros.Where(u => u.Tipo == eTipoColuna.Regiao).Select(s => s.Id).ToArray());
                }
            }

            // Grouping uses the same expression as the select so each bucket is a single row.
            if (considerarMesmoMes)
            {
                sql.Append("group by Emissao Order by Emissao ");
            }
            else
            {
                sql.Append("group by date(emissao,'start of month') ");
            }

            List<EvolucaoItem> evolucaoItems = null;

            // The using block disposes the connection that was passed in, so the caller cannot
            // reuse it after this call.
            using (IDbConnection conn = conexao)
            {
                evolucaoItems = conn.Query<EvolucaoItem>(sql.ToString(), parametros).ToList();
            }

            // Steps the gap-filling loop: one day in daily mode, or the first day of the next
            // month in monthly mode.
            Func<DateTime, DateTime> incremento;

            if (considerarMesmoMes)
            {
                incremento = (data) => data.AddDays(1);
            }
            else
            {
                incremento = (data) => new DateTime(data.AddMonths(1).Year, data.AddMonths(1).Month, 1);
            }

            // Monthly mode starts at the first day of the start month to line up with SQLite's
            // buckets. For example, from the 15th of one month to the 10th of two months later,
            // the loop visits three month starts, since the third is still at or before
            // periodoFinal.
            for (DateTime data = considerarMesmoMes ? periodoInicial : new DateTime(periodoInicial.Year, periodoInicial.Month, 1); data <= periodoFinal; data = incremento(data))
            {
                // Matching uses exact DateTime equality, so query buckets must carry the same time
                // of day as the loop dates to count as present.
                if (!evolucaoItems.Exists(e => e.Emissao == data))
                {
                    // Zero rows fill gaps only across the current period; missing buckets of the
                    // year-earlier range are not added.
                    evolucaoItems.Add(new EvolucaoItem(data, 0, 0, 0, 0, 0, 0));
                }
            }

            // Sorting by Emissao places the year-earlier rows before the current ones.
            return evolucaoItems.OrderBy(e => e.Emissao).ToList<EvolucaoItem>();
        }
    }
}
