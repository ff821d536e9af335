using Cyreren.Core.Data;
using Cyreren.Core.Model;
using Dapper;
using System;
using System.Collections.Generic;
using System.Data.SQLite;
using System.Linq;
using System.Text;
using System.Threading.Tasks;

namespace Cyreren.Analises.Model.Pesquisas
{
    /// <summary>
    /// The values of one dimension that the filter screens list: each element sold in the period
    /// under the chosen filters, with its number of customers (Itens) and its sales total (Vendas).
    /// </summary>
    public static class Pesquisa
    {
        /// <summary>
        /// filtros2 adds a second set of filters on top of filtros; pesquisa keeps only the names
        /// that contain it. Both may be null. With a second period (Fotografe's two), the values sold
        /// in either period are listed, totalled over both.
        /// </summary>
        public static Task<List<ItemLista>> RetornaListaAsync(iConexao banco, List<Filtro> filtros, eTipoColuna coluna, List<Tipo> tipos,
            DateTime periodoInicial, DateTime periodoFinal, List<Filtro> filtros2, string pesquisa,
            DateTime? periodoInicial2 = null, DateTime? periodoFinal2 = null)
        {
            return Task.Run(() =>
            {
                var todos = (filtros ?? new List<Filtro>()).Concat(filtros2 ?? new List<Filtro>()).ToList();
                var parametros = new DynamicParameters();
                parametros.Add("inicio", Utils.RetornaStringDeData(periodoInicial));
                parametros.Add("fim", Utils.RetornaStringDeData(periodoFinal));

                var sql = new StringBuilder();
                sql.AppendLine($"SELECT {Id(coluna)} AS Id, {Nome(coluna)} AS Valor, {Cnpj(coluna)} AS Cnpj,");
                sql.AppendLine("       COUNT(DISTINCT Venda.ClienteID) AS Itens, IFNULL(SUM(VendaProduto.Valor), 0) AS Vendas");
                sql.AppendLine(OrigemVendas(todos, parametros));
                if (periodoInicial2.HasValue && periodoFinal2.HasValue)
                {
                    parametros.Add("inicio2", Utils.RetornaStringDeData(periodoInicial2.Value));
                    parametros.Add("fim2", Utils.RetornaStringDeData(periodoFinal2.Value));
                    sql.AppendLine("AND (date(Venda.Emissao) BETWEEN @inicio AND @fim OR date(Venda.Emissao) BETWEEN @inicio2 AND @fim2)");
                }
                else
                    sql.AppendLine("AND date(Venda.Emissao) BETWEEN @inicio AND @fim");

                sql.AppendLine($"GROUP BY {Chave(coluna)}");
                if (!string.IsNullOrEmpty(pesquisa))
                {
                    sql.AppendLine("HAVING Valor LIKE @pesquisa");
                    parametros.Add("pesquisa", "%" + pesquisa + "%");
                }
                sql.AppendLine("ORDER BY Vendas DESC");

                using (var conexao = new SQLiteConnection(banco.StringConexao))
                {
                    return conexao.Query<ItemLista>(sql.ToString(), parametros).ToList();
                }
            });
        }

        /// <summary>
        /// The sales items joined to every dimension, restricted by the filters (their ids go into
        /// parametros); the caller appends its own AND conditions.
        /// </summary>
        public static string OrigemVendas(List<Filtro> filtros, DynamicParameters parametros)
        {
            var sql = new StringBuilder();
            sql.AppendLine("FROM Venda");
            sql.AppendLine("INNER JOIN VendaProduto ON Venda.ID = VendaProduto.VendaID");
            sql.AppendLine("INNER JOIN Cliente ON Venda.ClienteID = Cliente.ID");
            sql.AppendLine("INNER JOIN Produto ON VendaProduto.ProdutoID = Produto.ID");
            sql.AppendLine("LEFT JOIN Cidade ON Cliente.CidadeID = Cidade.ID");
            sql.AppendLine("LEFT JOIN Estado ON Cidade.EstadoID = Estado.ID");
            foreach (var t in new[] { "Filial", "Regiao", "Gerente", "Representante", "Canal", "Segmento", "Coringa" })
                sql.AppendLine($"LEFT JOIN {t} ON Venda.{t}ID = {t}.ID");
            foreach (var t in new[] { "Marca", "Linha", "Grupo", "Subgrupo" })
                sql.AppendLine($"LEFT JOIN {t} ON Produto.{t}ID = {t}.ID");
            sql.AppendLine("WHERE 1 = 1");

            foreach (var tipo in filtros.Select(f => f.Tipo).Distinct())
            {
                string nome = "f" + (int)tipo;
                parametros.Add(nome, filtros.Where(f => f.Tipo == tipo).Select(f => f.Id).Distinct().ToArray());
                if (tipo == eTipoColuna.ClienteFilial)
                    sql.AppendLine($"AND Cliente.CnpjInicio IN (SELECT CnpjInicio FROM Cliente WHERE ID IN @{nome})");
                else
                    sql.AppendLine($"AND {Tabela(tipo)}.ID IN @{nome}");
            }
            return sql.ToString();
        }

        /// <summary>The expression that groups the sales by one element of the dimension.</summary>
        public static string Chave(eTipoColuna coluna)
        {
            return coluna == eTipoColuna.ClienteFilial ? "Cliente.CnpjInicio" : $"{Tabela(coluna)}.ID";
        }

        /// <summary>The element's name, inside a query grouped by Chave.</summary>
        public static string Nome(eTipoColuna coluna)
        {
            return coluna == eTipoColuna.ClienteFilial ? "MIN(Cliente.Nome)" : $"{Tabela(coluna)}.Nome";
        }

        private static string Id(eTipoColuna coluna)
        {
            return coluna == eTipoColuna.ClienteFilial ? "MIN(Cliente.ID)" : $"{Tabela(coluna)}.ID";
        }

        private static string Cnpj(eTipoColuna coluna)
        {
            if (coluna == eTipoColuna.Cliente) return "Cliente.CnpjTotal";
            if (coluna == eTipoColuna.ClienteFilial) return "Cliente.CnpjInicio";
            return "NULL";
        }

        private static string Tabela(eTipoColuna coluna)
        {
            // Named one by one: eTipoColuna has several names for one value (UF = Estado), so ToString may give any.
            switch (coluna)
            {
                case eTipoColuna.Filial: return "Filial";
                case eTipoColuna.Estado: return "Estado";
                case eTipoColuna.Cidade: return "Cidade";
                case eTipoColuna.Regiao: return "Regiao";
                case eTipoColuna.Gerente: return "Gerente";
                case eTipoColuna.Representante: return "Representante";
                case eTipoColuna.Canal: return "Canal";
                case eTipoColuna.Segmento: return "Segmento";
                case eTipoColuna.Coringa: return "Coringa";
                case eTipoColuna.Marca: return "Marca";
                case eTipoColuna.Linha: return "Linha";
                case eTipoColuna.Grupo: return "Grupo";
                case eTipoColuna.Subgrupo: return "Subgrupo";
                case eTipoColuna.Produto: return "Produto";
                case eTipoColuna.Cliente: return "Cliente";
                default:
                    throw new ArgumentException($"Sem lista para {(int)coluna}.", nameof(coluna));
            }
        }
    }
}
