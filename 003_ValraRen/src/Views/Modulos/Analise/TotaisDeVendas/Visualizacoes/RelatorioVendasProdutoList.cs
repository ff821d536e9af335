/*
 * Builds a per-product sales report from the in-memory database, one row per product, with totals,
 * shares of the overall totals, averages and timing figures. Lista first sums each measure across
 * all sale items, then joins products to their group, subgroup, brand, line, five custom fields
 * and sales, groups by product and fills each row. The three private helpers derive the order
 * interval, the days since the last sale and the value on the last sale date from each product's
 * grouped sales and items. Only products with a match in every joined table appear.
 */
using System;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers;
using Cyreren.Helpers.Extensions;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes
{
    /// <summary>
    /// One report row; the query in Lista sets each property except Visivel.
    /// </summary>
    public class RelatorioVendasProdutoList
    {
        public string    Nome                       { get; set; }
        public int       ProdutoID                  { get; set; }
        public decimal   Valor                      { get; set; }
        /// <summary>
        /// Percent share of the overall total, kept in 0 to 100 with two decimals, for example 25.5
        /// for a quarter and a half point more; the other Percentual fields follow the same rule
        /// against their own totals.
        /// </summary>
        public float     ValorPercentual            { get; set; }
        public decimal   ValorMedio                 { get; set; }
        public decimal   Rentabilidade              { get; set; }
        public float     RentabilidadePercentual    { get; set; }
        public int       Quantidade                 { get; set; }
        public float     QuantidadePercentual       { get; set; }
        public double    Litros                     { get; set; }
        public float     LitrosPercentual           { get; set; }
        public double    Quilos                     { get; set; }
        public float     QuilosPercentual           { get; set; }
        public double    Metros                     { get; set; }
        public float     MetrosPercentual           { get; set; }
        public decimal   Valor1                     { get; set; }
        public float     Valor1Percentual           { get; set; }
        public decimal   Valor2                     { get; set; }
        public float     Valor2Percentual           { get; set; }
        public decimal   Valor3                     { get; set; }
        public float     Valor3Percentual           { get; set; }
        public decimal   Valor4                     { get; set; }
        public float     Valor4Percentual           { get; set; }
        public decimal   Valor5                     { get; set; }
        public float     Valor5Percentual           { get; set; }
        public int       Pedidos                    { get; set; }
        public int       Clientes                   { get; set; }
        public float     Margem                     { get; set; }
        /// <summary>
        /// Average days between orders, where an order is a distinct pair of customer and issue
        /// date.
        /// </summary>
        public double    DiasEntrePedidos           { get; set; }
        public decimal   ValorPorDia                { get; set; }
        /// <summary>
        /// Days from the product's last sale to the end date of the selected filter.
        /// </summary>
        public int       DiasUltimaVenda            { get; set; }
        public decimal   ValorUltimaVenda           { get; set; }
        public string    Grupo                      { get; set; }
        public string    Subgrupo                   { get; set; }
        public string    Marca                      { get; set; }
        public string    Linha                      { get; set; }
        public string    Campo1                     { get; set; }
        public string    Campo2                     { get; set; }
        public string    Campo3                     { get; set; }
        public string    Campo4                     { get; set; }
        public string    Campo5                     { get; set; }
        /// <summary>
        /// Starts as true on every row built by Lista.
        /// </summary>
        public bool      Visivel                    { get; set; } = true;

        /// <summary>
        /// Divides the span of selling days by the number of distinct customer and issue-date pairs
        /// among the product's sales, so two sales to one customer on the same day count once.
        /// </summary>
        private static double CalculaDiasEntrePedidos(List<Venda> vendas, int dias)
        {
            // A product sold on one day only has a span of zero, and the result is zero instead of
            // a division.
            if (dias == 0)
            {
                return 0;
            }
            
            // Each grouped product has at least one sale, so this count is at least one when
            // reached. For example, a 30-day span with 6 distinct pairs gives 5 days between
            // orders.
            double entre = Convert.ToDouble(
                vendas
                .GroupBy(v => new 
                { 
                    v.ClienteID,
                    v.Emissao
                })
                .Select(g => "")
                .Count());

            return dias / entre;
        }

        /// <summary>
        /// Uses the Subtract extension imported from the helpers namespace on two DateOnly values
        /// and takes its day count.
        /// </summary>
        private static int CalculaDiasUltimaVenda(DateOnly dataUltimaVenda, DateOnly ultimoDiaFiltro)
        {
            return ultimoDiaFiltro.Subtract(dataUltimaVenda).Days;
        }

        /// <summary>
        /// Sums the product's item values on sales issued on the given date, which Lista passes as
        /// the product's last sale date.
        /// </summary>
        private static decimal CalculaValorUltimaVenda(List<Venda> vendas, List<VendaProduto> vendasProduto, DateOnly dataFinal)
        {
            // The item list holds only this product's items, so joining on sale ID keeps the sum
            // to this product even when a sale has other products.
            return vendas
                   .Join(
                       vendasProduto,
                       v => v.ID,
                       vp => vp.VendaID,
                       (v, vp) => new { v, vp })
                   .Where(a => a.v.Emissao == dataFinal)
                   .Select(a => a.vp.Valor)
                   .Sum(c => c);
        }

        /// <summary>
        /// Totals are summed as soon as this is called; the returned query itself runs only when it
        /// is enumerated, and again on each enumeration.
        /// </summary>
        public static IEnumerable<RelatorioVendasProdutoList> Lista(Database virtualDatabase, IProgress<Double> progresso)
        {
            // The step is one hundredth of the product count, for example 2 for 250 products;
            // below 100 products integer division gives 0, which the check below raises to 1.
            int totalItens = virtualDatabase.Produtos.Count();
            int incrementarACadaQuantosItens = totalItens / 100;

            if(incrementarACadaQuantosItens == 0)
            {
                incrementarACadaQuantosItens = 1;
            }

            // Processed count kept as a double so a fraction of the total can be formed from it.
            double itensProcessados = 0;

            // End of the selected date range, used to measure days since each product's last sale.
            DateOnly dataFinalFiltro = virtualDatabase.DataFinalSelecionada;
            
            // Grand totals over all sale items; each row's share is its own sum against these. The
            // value and profit totals are summed without checking the Possui flags used in the
            // grouping.
            decimal valorTotal        = virtualDatabase.VendasProduto.Sum(v => v.Valor);
            decimal rentabilidadeTotal= virtualDatabase.VendasProduto.Sum(v => v.Rentabilidade);
            // Quantity is summed as double so the share below divides in floating point.
            double     quantidadeTotal   = virtualDatabase.VendasProduto.Sum(v => v.Quantidade);
            // Each optional measure is only summed when the database reports having it; otherwise
            // its total stays zero and every share for it becomes zero.
            double  litrosTotal       = virtualDatabase.PossuiLitros ? virtualDatabase.VendasProduto.Sum(v => v.Litros)   : 0;
            double  quilosTotal       = virtualDatabase.PossuiQuilos ? virtualDatabase.VendasProduto.Sum(v => v.Quilos)   : 0;
            double  metrosTotal       = virtualDatabase.PossuiMetros ? virtualDatabase.VendasProduto.Sum(v => v.Metros)   : 0;
            decimal valor1Total       = virtualDatabase.PossuiValor1 ? virtualDatabase.VendasProduto.Sum(v => v.Valor1)   : decimal.Zero;
            decimal valor2Total       = virtualDatabase.PossuiValor2 ? virtualDatabase.VendasProduto.Sum(v => v.Valor2)   : decimal.Zero;
            decimal valor3Total       = virtualDatabase.PossuiValor3 ? virtualDatabase.VendasProduto.Sum(v => v.Valor3)   : decimal.Zero;
            decimal valor4Total       = virtualDatabase.PossuiValor4 ? virtualDatabase.VendasProduto.Sum(v => v.Valor4)   : decimal.Zero;
            decimal valor5Total       = virtualDatabase.PossuiValor5 ? virtualDatabase.VendasProduto.Sum(v => v.Valor5)   : decimal.Zero;

            // Inner joins drop any product lacking a group, subgroup, brand, line, any of the five
            // fields, or at least one sale item with its sale.
            return

            from produtos in virtualDatabase.Produtos
            join grupos in virtualDatabase.Grupos on produtos.GrupoID equals grupos.ID
            join subgrupos in virtualDatabase.Subgrupos on produtos.SubgrupoID equals subgrupos.ID
            join marcas in virtualDatabase.Marcas on produtos.MarcaID equals marcas.ID
            join linhas in virtualDatabase.Linhas on produtos.LinhaID equals linhas.ID
            join vendasProduto in virtualDatabase.VendasProduto on produtos.ID equals vendasProduto.ProdutoID
            join vendas in virtualDatabase.Vendas on vendasProduto.VendaID equals vendas.ID
            join campo1 in virtualDatabase.ProdutosCampos1 on produtos.Campo1ID equals campo1.ID
            join campo2 in virtualDatabase.ProdutosCampos2 on produtos.Campo2ID equals campo2.ID
            join campo3 in virtualDatabase.ProdutosCampos3 on produtos.Campo3ID equals campo3.ID
            join campo4 in virtualDatabase.ProdutosCampos4 on produtos.Campo4ID equals campo4.ID
            join campo5 in virtualDatabase.ProdutosCampos5 on produtos.Campo5ID equals campo5.ID
            group new { vendasProduto, vendas } by new
            {
                // The key includes the descriptive names along with the ID, so each product gives
                // one group as long as each of its joins has exactly one match.
                produtos.ID,
                produtos.Nome,
                GrupoNome       = grupos.Nome,
                SubgrupoNome    = subgrupos.Nome,
                MarcaNome       = marcas.Nome,
                LinhaNome       = linhas.Nome,
                Campo1Nome      = campo1.Nome,
                Campo2Nome      = campo2.Nome,
                Campo3Nome      = campo3.Nome,
                Campo4Nome      = campo4.Nome,
                Campo5Nome      = campo5.Nome
            } into g
            select new
            {
                // The item list holds one entry per joined sale item, the sale list each sale
                // once. They are kept for the helper calculations at the end.
                ProdutoId       = g.Key.ID,
                ProdutoNome     = g.Key.Nome,
                GrupoNome       = g.Key.GrupoNome,
                SubgrupoNome    = g.Key.SubgrupoNome,
                MarcaNome       = g.Key.MarcaNome,
                LinhaNome       = g.Key.LinhaNome,
                Campo1Nome      = g.Key.Campo1Nome,
                Campo2Nome      = g.Key.Campo2Nome,
                Campo3Nome      = g.Key.Campo3Nome,
                Campo4Nome      = g.Key.Campo4Nome,
                Campo5Nome      = g.Key.Campo5Nome,
                vendasProduto   = g.Select(v => v.vendasProduto).ToList(),
                vendas          = g.Select(v => v.vendas).Distinct().ToList(),
                Valor           = virtualDatabase.PossuiValor      ? g.Sum(v => v.vendasProduto.Valor)           : decimal.Zero,
                Rentabilidade   = virtualDatabase.PossuiRentabilidade ? g.Sum(v => v.vendasProduto.Rentabilidade)     : decimal.Zero,
                Quantidade      = Convert.ToDouble( g.Sum(v => v.vendasProduto.Quantidade) ),
                Litros          = virtualDatabase.PossuiLitros     ? Convert.ToDouble( g.Sum(v => v.vendasProduto.Litros) ) : 0,
                Quilos          = virtualDatabase.PossuiQuilos     ? Convert.ToDouble( g.Sum(v => v.vendasProduto.Quilos) ) : 0,
                Metros          = virtualDatabase.PossuiMetros     ? Convert.ToDouble( g.Sum(v => v.vendasProduto.Metros) ) : 0,
                Valor1          = virtualDatabase.PossuiValor1     ? g.Sum(v => v.vendasProduto.Valor1)          : decimal.Zero,
                Valor2          = virtualDatabase.PossuiValor2     ? g.Sum(v => v.vendasProduto.Valor2)          : decimal.Zero,
                Valor3          = virtualDatabase.PossuiValor3     ? g.Sum(v => v.vendasProduto.Valor3)          : decimal.Zero,
                Valor4          = virtualDatabase.PossuiValor4     ? g.Sum(v => v.vendasProduto.Valor4)          : decimal.Zero,
                Valor5          = virtualDatabase.PossuiValor5     ? g.Sum(v => v.vendasProduto.Valor5)          : decimal.Zero,
                PrimeiraVenda   = g.Min(v => v.vendas.Emissao),
                UltimaVenda     = g.Max(v => v.vendas.Emissao),
                DiasDeVenda     = Cyreren.Helpers.Extensions.DateOnlyExtensions.Subtract(g.Max(v => v.vendas.Emissao), g.Min(v => v.vendas.Emissao)).Days,
                DiasUteisDeVenda= g.Min(v => v.vendas.Emissao).DiasUteisAte(g.Max(v => v.vendas.Emissao)),
                Pedidos         = g.Select(v => v.vendas.ID).Distinct().Count(),
            }
            into a
            orderby
                a.ProdutoNome
            select new RelatorioVendasProdutoList
            {
                // Rows are ordered by product name. Each share divides the row's sum by the
                // matching grand total times 100, rounds to two places and converts to float, with
                // a zero total giving 0; for example 250 of 1000 gives 25. ValorMedio divides
                // value by quantity, such as 500 over 20 units giving 25. Quantidade goes back to
                // int through Convert.ToInt32, which rounds to the nearest whole number. Margem is
                // profit over value, so 150 on 600 gives 25. ValorPorDia divides value by the day
                // span and is 0 when all sales fall on one date. Clientes counts distinct
                // customers on the product's distinct sales.
                ProdutoID            = a.ProdutoId,
                Nome                 = a.ProdutoNome,
                Grupo                = a.GrupoNome,
                Subgrupo             = a.SubgrupoNome,
                Marca                = a.MarcaNome,
                Linha                = a.LinhaNome,
                Campo1               = a.Campo1Nome,
                Campo2               = a.Campo2Nome,
                Campo3               = a.Campo3Nome,
                Campo4               = a.Campo4Nome,
                Campo5               = a.Campo5Nome,
                Valor                = a.Valor,
                ValorPercentual      = Convert.ToSingle(Math.Round(valorTotal        == 0 ? 0 : a.Valor          * 100 / valorTotal,          2)),
                ValorMedio           = a.Quantidade       == 0 ? 0 : a.Valor         / Convert.ToDecimal(a.Quantidade),
                Rentabilidade        = a.Rentabilidade,
                RentabilidadePercentual = Convert.ToSingle(Math.Round(rentabilidadeTotal == 0 ? 0 : a.Rentabilidade * 100 / rentabilidadeTotal,   2)),
                Quantidade           = Convert.ToInt32(a.Quantidade),
                QuantidadePercentual = Convert.ToSingle(Math.Round(quantidadeTotal   == 0 ? 0 : a.Quantidade     * 100 / quantidadeTotal,     2)),
                Litros               = a.Litros,
                LitrosPercentual     = Convert.ToSingle(Math.Round(litrosTotal       == 0 ? 0 : a.Litros         * 100 / litrosTotal,         2)),
                Quilos               = a.Quilos,
                QuilosPercentual     = Convert.ToSingle(Math.Round(quilosTotal       == 0 ? 0 : a.Quilos         * 100 / quilosTotal,         2)),
                Metros               = a.Metros,
                MetrosPercentual     = Convert.ToSingle(Math.Round(metrosTotal       == 0 ? 0 : a.Metros         * 100 / metrosTotal,         2)),
                Valor1               = a.Valor1,
                Valor1Percentual     = Convert.ToSingle(Math.Round(valor1Total       == 0 ? 0 : a.Valor1         * 100 / valor1Total,         2)),
                Valor2               = a.Valor2,
                Valor2Percentual     = Convert.ToSingle(Math.Round(valor2Total       == 0 ? 0 : a.Valor2         * 100 / valor2Total,         2)),
                Valor3               = a.Valor3,
                Valor3Percentual     = Convert.ToSingle(Math.Round(valor3Total       == 0 ? 0 : a.Valor3         * 100 / valor3Total,         2)),
                Valor4               = a.Valor4,
                Valor4Percentual     = Convert.ToSingle(Math.Round(valor4Total       == 0 ? 0 : a.Valor4         * 100 / valor4Total,         2)),
                Valor5               = a.Valor5,
                Valor5Percentual     = Convert.ToSingle(Math.Round(valor5Total       == 0 ? 0 : a.Valor5         * 100 / valor5Total,         2)),
                Pedidos              = a.Pedidos,
                Clientes             = a.vendas.Select(v => v.ClienteID).Distinct().Count(),
                Margem               = Convert.ToSingle(Math.Round(a.Valor           == 0 ? 0 : a.Rentabilidade  * 100 / a.Valor,             2)),
                DiasEntrePedidos     = CalculaDiasEntrePedidos(a.vendas.ToList(), a.DiasDeVenda),
                ValorPorDia          = a.DiasDeVenda      == 0 ? 0 : a.Valor         / a.DiasDeVenda,
                DiasUltimaVenda      = CalculaDiasUltimaVenda(a.UltimaVenda, dataFinalFiltro),
                ValorUltimaVenda     = CalculaValorUltimaVenda(a.vendas.ToList(), a.vendasProduto.ToList(), a.UltimaVenda)
            };
        }
    }
}
