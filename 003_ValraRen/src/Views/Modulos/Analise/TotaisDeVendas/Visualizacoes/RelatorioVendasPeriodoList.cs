/*
 * Builds one sales summary row per period from the in-memory sales data. Lista first sums every
 * product sale line into grand totals, then joins each line to its sale and groups the pairs by
 * the period the caller's function assigns to the sale's issue date. Each group's sums of Valor,
 * Rentabilidade, Quantidade, Quilos, Litros, Metros and Valor1 to Valor5 are divided by the grand
 * totals to give shares. Margin and averages come from the same period sums.
 */
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes
{
    /// <summary>
    /// One result row holding a period's sums, their shares of the grand totals and the averages
    /// derived from them, all filled by Lista.
    /// </summary>
    public class RelatorioVendasPeriodoList
    {
        /// <summary>
        /// Grouping key: there is one row per distinct value the period function returns, compared
        /// with Periodo's default equality.
        /// </summary>
        public Periodo Periodo { get; set; }
        public bool Visivel { get; set; } = true;

        /// <summary>
        /// Distinct sale IDs in the period, so a sale with several product lines counts once: lines
        /// from sales 10, 10 and 11 give 2. Produtos and Clientes count distinct ProdutoID and
        /// ClienteID the same way.
        /// </summary>
        public int Pedidos { get; set; }
        public int Produtos { get; set; }
        public int Clientes { get; set; }
        public decimal ValorTotal { get; set; }
        /// <summary>
        /// Each Percentual field is a fraction of the grand total, not a value times 100: a period
        /// with ValorTotal 250 out of 1000 gets 0.25.
        /// </summary>
        public float ValorPercentual { get; set; }
        public decimal RentabilidadeTotal { get; set; }
        public float RentabilidadePercentual { get; set; }
        public double Quantidade { get; set; }
        public float QuantidadePercentual { get; set; }
        public double Litros { get; set; }
        public float LitrosPercentual { get; set; }
        public double Quilos { get; set; }
        public float QuilosPercentual { get; set; }
        public double Metros { get; set; }
        public float MetrosPercentual { get; set; }
        public decimal Valor1 { get; set; }
        public float Valor1Percentual { get; set; }
        public decimal Valor2 { get; set; }
        public float Valor2Percentual { get; set; }
        public decimal Valor3 { get; set; }
        public float Valor3Percentual { get; set; }
        public decimal Valor4 { get; set; }
        public float Valor4Percentual { get; set; }
        public decimal Valor5 { get; set; }
        public float Valor5Percentual { get; set; }
        /// <summary>
        /// Rentabilidade divided by Valor for the period, or 0 when the period's Valor is 0: 30 of
        /// profit on 200 of sales gives 0.15.
        /// </summary>
        public float Margem { get; set; }
        /// <summary>
        /// Period Valor divided by Pedidos, which is at least 1 because every group holds at least
        /// one joined sale: 900 over 3 orders gives 300.
        /// </summary>
        public decimal TicketMedio { get; set; }
        /// <summary>
        /// Period Valor divided by summed Quantidade, so each line weighs by its quantity: 500 over
        /// 20 units gives 25.
        /// </summary>
        public decimal PrecoMedioProduto { get; set; }

        /// <summary>
        /// The grand totals are computed when Lista is called, but the returned query is lazy. The
        /// join, the grouping and the getPeriodo calls run each time the result is enumerated.
        /// Periods without sales produce no row.
        /// </summary>
        public static IEnumerable<RelatorioVendasPeriodoList> Lista(Database virtualDatabase, Func<DateOnly, Periodo> getPeriodo, IProgress<double> progresso)
        {
            int totalItens = virtualDatabase.DataInicialSelecionada.RangeMeses(virtualDatabase.DataFinalSelecionada).Count();
            // One hundredth of the month count, raised to 1 when integer division gives 0: 250
            // months give 2, and 40 months give 0, which becomes 1.
            int incrementarACadaQuantosItens = totalItens / 100;
            if (incrementarACadaQuantosItens == 0)
                incrementarACadaQuantosItens = 1;

            double itensProcessados = 0;

            // These grand totals over all product lines are taken before the join and serve as the
            // denominators of the Percentual fields.
            decimal valorTotal = virtualDatabase.VendasProduto.Sum(v => v.Valor);
            decimal rentabilidadeTotal = virtualDatabase.VendasProduto.Sum(v => v.Rentabilidade);
            double quantidadeTotal = virtualDatabase.VendasProduto.Sum(v => v.Quantidade);
            double quilosTotal = virtualDatabase.VendasProduto.Sum(v => v.Quilos);
            double litrosTotal = virtualDatabase.VendasProduto.Sum(v => v.Litros);
            double metrosTotal = virtualDatabase.VendasProduto.Sum(v => v.Metros);
            // When PossuiValor1 is false the total is 0 without summing. A zero total makes the
            // query skip the period sum and set the share to 0. Valor2 to Valor5 follow the same
            // rule.
            decimal valor1Total = virtualDatabase.PossuiValor1 ? virtualDatabase.VendasProduto.Sum(v => v.Valor1) : 0;
            decimal valor2Total = virtualDatabase.PossuiValor2 ? virtualDatabase.VendasProduto.Sum(v => v.Valor2) : 0;
            decimal valor3Total = virtualDatabase.PossuiValor3 ? virtualDatabase.VendasProduto.Sum(v => v.Valor3) : 0;
            decimal valor4Total = virtualDatabase.PossuiValor4 ? virtualDatabase.VendasProduto.Sum(v => v.Valor4) : 0;
            decimal valor5Total = virtualDatabase.PossuiValor5 ? virtualDatabase.VendasProduto.Sum(v => v.Valor5) : 0;

            // The inner join keeps only product lines whose VendaID matches a sale ID. Each
            // following Select wraps the previous anonymous object as property a and adds one
            // value, so the number of a's in a path picks the stage. In the final Select, a is the
            // Pedidos stage, a.a adds Valor5, and fourteen a's before g reach the group. Inserting
            // or removing a stage shifts every path after it, so each a chain must be edited to
            // match.
            return virtualDatabase.VendasProduto.Join(virtualDatabase.Vendas, vendasProduto => vendasProduto.VendaID, vendas => vendas.ID, (vendasProduto, vendas) => new { vendasProduto, vendas })
                                                .GroupBy(a => getPeriodo(a.vendas.Emissao), a => new { a.vendasProduto, a.vendas })
                                                .Select(g => new { g, Vendas = g.Select(s => s.vendas).Distinct().ToList() })
                                                .Select(a => new { a, VendasProduto = a.g.Select(s => s.vendasProduto).ToList() })
                                                .Select(a => new { a, ValorTotal = a.VendasProduto.Sum(v => v.Valor) })
                                                .Select(a => new { a, RentabilidadeTotal = a.a.VendasProduto.Sum(v => v.Rentabilidade) })
                                                .Select(a => new { a, Quantidade = a.a.a.VendasProduto.Sum(v => v.Quantidade) })
                                                .Select(a => new { a, Quilos = Convert.ToDouble(a.a.a.a.VendasProduto.Sum(v => v.Quilos)) })
                                                .Select(a => new { a, Litros = Convert.ToDouble(a.a.a.a.a.VendasProduto.Sum(v => v.Litros)) })
                                                .Select(a => new { a, Metros = Convert.ToDouble(a.a.a.a.a.a.VendasProduto.Sum(v => v.Metros)) })
                                                .Select(a => new { a, Valor1 = valor1Total == 0 ? 0 : a.a.a.a.a.a.a.VendasProduto.Sum(v => v.Valor1) })
                                                .Select(a => new { a, Valor2 = valor2Total == 0 ? 0 : a.a.a.a.a.a.a.a.VendasProduto.Sum(v => v.Valor2) })
                                                .Select(a => new { a, Valor3 = valor3Total == 0 ? 0 : a.a.a.a.a.a.a.a.a.VendasProduto.Sum(v => v.Valor3) })
                                                .Select(a => new { a, Valor4 = valor4Total == 0 ? 0 : a.a.a.a.a.a.a.a.a.a.VendasProduto.Sum(v => v.Valor4) })
                                                .Select(a => new { a, Valor5 = valor5Total == 0 ? 0 : a.a.a.a.a.a.a.a.a.a.a.VendasProduto.Sum(v => v.Valor5) })
                                                .Select(a => new { a, Pedidos = a.a.a.a.a.a.a.a.a.a.a.a.a.g.Select(v => v.vendas.ID).Distinct().Count() })
                                                .Select(a => new RelatorioVendasPeriodoList()
                                                {
                                                    Periodo = a.a.a.a.a.a.a.a.a.a.a.a.a.a.g.Key,
                                                    Pedidos = a.Pedidos,
                                                    Valor1 = a.a.a.a.a.a.Valor1,
                                                    Valor2 = a.a.a.a.a.Valor2,
                                                    Valor3 = a.a.a.a.Valor3,
                                                    Valor4 = a.a.a.Valor4,
                                                    Valor5 = a.a.Valor5,
                                                    ValorTotal = a.a.a.a.a.a.a.a.a.a.a.a.ValorTotal,
                                                    RentabilidadeTotal = a.a.a.a.a.a.a.a.a.a.a.RentabilidadeTotal,
                                                    Quantidade = a.a.a.a.a.a.a.a.a.a.Quantidade,
                                                    Quilos = a.a.a.a.a.a.a.a.a.Quilos,
                                                    Litros = a.a.a.a.a.a.a.a.Litros,
                                                    Metros = a.a.a.a.a.a.a.Metros,
                                                    Produtos = a.a.a.a.a.a.a.a.a.a.a.a.a.a.g.Select(v => v.vendasProduto.ProdutoID).Distinct().Count(),
                                                    Clientes = a.a.a.a.a.a.a.a.a.a.a.a.a.a.g.Select(v => v.vendas.ClienteID).Distinct().Count(),
                                                    ValorPercentual = (float)(a.a.a.a.a.a.a.a.a.a.a.a.ValorTotal / valorTotal),
                                                    RentabilidadePercentual = rentabilidadeTotal == 0 ? 0 : (float)(a.a.a.a.a.a.a.a.a.a.a.RentabilidadeTotal / rentabilidadeTotal),
                                                    QuantidadePercentual = (float)(a.a.a.a.a.a.a.a.a.a.Quantidade / quantidadeTotal),
                                                    QuilosPercentual = (float)(a.a.a.a.a.a.a.a.a.Quilos / quilosTotal),
                                                    LitrosPercentual = (float)(a.a.a.a.a.a.a.a.Litros / litrosTotal),
                                                    MetrosPercentual = (float)(a.a.a.a.a.a.a.Metros / metrosTotal),
                                                    Valor1Percentual = valor1Total == 0 ? 0 : (float)(a.a.a.a.a.a.Valor1 / valor1Total),
                                                    Valor2Percentual = valor2Total == 0 ? 0 : (float)(a.a.a.a.a.Valor2 / valor2Total),
                                                    Valor3Percentual = valor3Total == 0 ? 0 : (float)(a.a.a.a.Valor3 / valor3Total),
                                                    Valor4Percentual = valor4Total == 0 ? 0 : (float)(a.a.a.Valor4 / valor4Total),
                                                    Valor5Percentual = valor5Total == 0 ? 0 : (float)(a.a.Valor5 / valor5Total),
                                                    Margem = a.a.a.a.a.a.a.a.a.a.a.a.ValorTotal == 0 ? 0 : (float)(a.a.a.a.a.a.a.a.a.a.a.RentabilidadeTotal / a.a.a.a.a.a.a.a.a.a.a.a.ValorTotal),
                                                    TicketMedio = a.a.a.a.a.a.a.a.a.a.a.a.ValorTotal / a.Pedidos,
                                                    PrecoMedioProduto = a.a.a.a.a.a.a.a.a.a.a.a.ValorTotal / (decimal)a.a.a.a.a.a.a.a.a.a.Quantidade
                                                });
        }
    }
}
