/*
 * Builds a per-city sales report from an in-memory Database. Lista first sums every sales-product
 * row into grand totals. It then joins cities through states, clients and sales down to their
 * product rows, groups them by city, and derives counts, sums, shares of the grand totals and
 * timing figures for each group. CalculaValorUltimaVenda supplies the value of a city's last sales
 * day. The result is a lazy sequence ordered by city name, and progress is reported through the
 * supplied IProgress as it is enumerated, not when Lista returns.
 */
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Linq;
using Cyreren.Helpers.Extensions;
using ValraRen.Model;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes
{
    public class RelatorioVendasCidadeList
    {
        [PesquisavelNaView]
        public required string Nome { get; init; }
        public required int CidadeID { get; init; }
        [PesquisavelNaView]
        public required string Estado { get; init; }

        public int Pedidos { get; init; }
        public int Produtos { get; init; }
        public int Clientes { get; init; }

        public decimal ValorTotal { get; init; }
        /// <summary>
        /// A percentage from 0 to 100, not a 0 to 1 fraction, because Lista multiplies the ratio by
        /// 100.
        /// </summary>
        public float ValorPercentual { get; init; }

        public decimal RentabilidadeTotal { get; init; }
        public float RentabilidadePercentual { get; init; }

        /// <summary>
        /// Lista casts the city quantity through int before storing it here, so 7.8 units becomes
        /// 7.0, while QuantidadePercentual and PrecoMedioProduto use the untruncated sum.
        /// </summary>
        public double Quantidade { get; init; }
        public float QuantidadePercentual { get; init; }
        public double Litros { get; init; }
        public float LitrosPercentual { get; init; }
        public double Quilos { get; init; }
        public float QuilosPercentual { get; init; }
        public double Metros { get; init; }
        public float MetrosPercentual { get; init; }
        public decimal Valor1 { get; init; }
        public float Valor1Percentual { get; init; }
        public decimal Valor2 { get; init; }
        public float Valor2Percentual { get; init; }
        public decimal Valor3 { get; init; }
        public float Valor3Percentual { get; init; }
        public decimal Valor4 { get; init; }
        public float Valor4Percentual { get; init; }
        public decimal Valor5 { get; init; }
        public float Valor5Percentual { get; init; }

        /// <summary>
        /// A plain ratio, unlike the percentage fields: rentabilidade 30 on valor 120 gives 0.25,
        /// not 25.
        /// </summary>
        public float Margem { get; init; }
        public decimal TicketMedio { get; init; }
        /// <summary>
        /// Lista sets this to null only when a city has no orders. Every group comes from at least
        /// one joined sale, so Lista always fills it with a number.
        /// </summary>
        public double? DiasEntrePedidos { get; init; }
        public decimal ValorMedioPorDia { get; init; }
        public int DiasUltimaVenda { get; init; }
        public decimal ValorUltimaVenda { get; init; }
        public decimal PrecoMedioProduto { get; init; }

        /// <summary>
        /// Joins the city's sales to its product rows and sums Valor for the rows whose sale was
        /// issued on dataFinal. Lista passes the city's last purchase date, so two sales that day
        /// with rows of 50 and 20 give 70.
        /// </summary>
        private static decimal CalculaValorUltimaVenda(List<Venda> vendas, List<VendaProduto> vendasProduto, DateOnly dataFinal)
        {
            return (from venda in vendas
                    join vendaprod in vendasProduto on venda.ID equals vendaprod.VendaID
                    select new { v = venda, vp = vendaprod })
                    .Where(a => a.v.Emissao == dataFinal)
                    .Select(a => a.vp.Valor)
                    .Sum(c => c);
        }

        /// <summary>
        /// Nothing is computed per city until the caller enumerates the result. The grand totals
        /// and the city count are taken eagerly, when Lista is called.
        /// </summary>
        public static IEnumerable<RelatorioVendasCidadeList> Lista(Database virtualDatabase, IProgress<double> progresso)
        {
            int totalCidades = virtualDatabase.Cidades.Count();
            // Sets how many rows pass between progress reports: 250 cities give a step of 2. Fewer
            // than 100 cities divide to 0, which is raised to 1 so the modulo in the final Select
            // never divides by zero.
            int incrementarACadaQuantosCidades = totalCidades / 100;
            if (incrementarACadaQuantosCidades == 0)
            {
                incrementarACadaQuantosCidades = 1;
            }
            double cidadesProcessadas = 0;

            // The totals cover the whole VendasProduto table, not only the rows that reach a city
            // through the joins. The city percentages therefore add up to 100 only when every row
            // joins through a client and a city.
            decimal valorTotal = virtualDatabase.VendasProduto.Sum(v => v.Valor);
            decimal rentabilidadeTotal = virtualDatabase.VendasProduto.Sum(v => v.Rentabilidade);
            double quantidadeTotal = virtualDatabase.VendasProduto.Sum(v => v.Quantidade);
            // When the database does not report an optional measure, its total stays 0. The Valor1
            // to Valor5 shares check for a total of 0 and then report 0.
            double litrosTotal = virtualDatabase.PossuiLitros ? virtualDatabase.VendasProduto.Sum(v => v.Litros) : 0;
            double quilosTotal = virtualDatabase.PossuiQuilos ? virtualDatabase.VendasProduto.Sum(v => v.Quilos) : 0;
            double metrosTotal = virtualDatabase.PossuiMetros ? virtualDatabase.VendasProduto.Sum(v => v.Metros) : 0;
            decimal valor1Total = virtualDatabase.PossuiValor1 ? virtualDatabase.VendasProduto.Sum(v => v.Valor1) : 0;
            decimal valor2Total = virtualDatabase.PossuiValor2 ? virtualDatabase.VendasProduto.Sum(v => v.Valor2) : 0;
            decimal valor3Total = virtualDatabase.PossuiValor3 ? virtualDatabase.VendasProduto.Sum(v => v.Valor3) : 0;
            decimal valor4Total = virtualDatabase.PossuiValor4 ? virtualDatabase.VendasProduto.Sum(v => v.Valor4) : 0;
            decimal valor5Total = virtualDatabase.PossuiValor5 ? virtualDatabase.VendasProduto.Sum(v => v.Valor5) : 0;

            DateOnly dataFinalFiltro = virtualDatabase.DataFinalSelecionada;

            // These are inner joins, so a city with no client, sale or product row is left out of
            // the report entirely. Each group collects its joined rows, and the lets derive the
            // distinct sales, the first and last emission dates and the per-city sums.
            return (from cidade in virtualDatabase.Cidades
                    join estado in virtualDatabase.Estados on cidade.EstadoID equals estado.ID
                    join cliente in virtualDatabase.Clientes on cidade.ID equals cliente.CidadeID
                    join vendas in virtualDatabase.Vendas on cliente.ID equals vendas.ClienteID
                    join vendasproduto in virtualDatabase.VendasProduto on vendas.ID equals vendasproduto.VendaID
                    group new { vendas, vendasproduto, cliente, estado } by new { CidadeID = cidade.ID, CidadeNome = cidade.Nome, EstadoNome = estado.Nome } into g
                    let vendas = g.Select(v => v.vendas).Distinct().ToList()
                    let vendasProduto = g.Select(v => v.vendasproduto).ToList()
                    let dataPrimeiraCompra = vendas.Min(v => v.Emissao)
                    let dataUltimaCompra = vendas.Max(v => v.Emissao)
                    let diasDesdePrimeiraCompra = dataPrimeiraCompra.DiasAte(dataFinalFiltro)
                    let valorCidade = vendasProduto.Sum(v => v.Valor)
                    let rentabilidadeCidade = vendasProduto.Sum(v => v.Rentabilidade)
                    let quantidadeCidade = Convert.ToDouble(vendasProduto.Sum(v => v.Quantidade))
                    let litrosCidade = vendasProduto.Sum(v => v.Litros)
                    let quilosCidade = vendasProduto.Sum(v => v.Quilos)
                    let metrosCidade = vendasProduto.Sum(v => v.Metros)
                    let valor1Cidade = vendasProduto.Sum(v => v.Valor1)
                    let valor2Cidade = vendasProduto.Sum(v => v.Valor2)
                    let valor3Cidade = vendasProduto.Sum(v => v.Valor3)
                    let valor4Cidade = vendasProduto.Sum(v => v.Valor4)
                    let valor5Cidade = vendasProduto.Sum(v => v.Valor5)
                    let pedidos = g.Select(v => v.vendas.ID).Distinct().Count()
                    orderby g.Key.CidadeNome
                    select new RelatorioVendasCidadeList()
                    {
                        // Each percentage is the city sum over the matching grand total.
                        // TicketMedio divides the value by the number of distinct orders: 300 over
                        // 3 orders gives 100. DiasEntrePedidos divides the days from the first to
                        // the last purchase by the orders: 30 days and 3 orders give 10.0.
                        // ValorMedioPorDia divides the value by the days from the first purchase
                        // to the selected end date.
                        CidadeID = g.Key.CidadeID,
                        Nome = g.Key.CidadeNome,
                        Estado = g.Key.EstadoNome,
                        Pedidos = pedidos,
                        Clientes = g.Select(v => v.cliente).Distinct().Count(),
                        Produtos = g.Select(v => v.vendasproduto).Select(v => v.ProdutoID).Distinct().Count(),

                        ValorTotal = valorCidade,
                        ValorPercentual = (float)(valorCidade / valorTotal) * 100,

                        RentabilidadeTotal = rentabilidadeCidade,
                        RentabilidadePercentual = rentabilidadeTotal == 0 ? 0 : (float)(rentabilidadeCidade / rentabilidadeTotal) * 100,

                        Quantidade = (int)quantidadeCidade,
                        QuantidadePercentual = (float)(quantidadeCidade / Convert.ToDouble(quantidadeTotal)) * 100,

                        Litros = litrosCidade,
                        LitrosPercentual = (float)(litrosCidade / litrosTotal) * 100,
                        Quilos = quilosCidade,
                        QuilosPercentual = (float)(quilosCidade / quilosTotal) * 100,
                        Metros = metrosCidade,
                        MetrosPercentual = (float)(metrosCidade / metrosTotal) * 100,
                        Valor1 = valor1Cidade,
                        Valor1Percentual = valor1Total != 0 ? (float)(valor1Cidade / valor1Total) * 100 : 0,
                        Valor2 = valor2Cidade,
                        Valor2Percentual = valor2Total != 0 ? (float)(valor2Cidade / valor2Total) * 100 : 0,
                        Valor3 = valor3Cidade,
                        Valor3Percentual = valor3Total != 0 ? (float)(valor3Cidade / valor3Total) * 100 : 0,
                        Valor4 = valor4Cidade,
                        Valor4Percentual = valor4Total != 0 ? (float)(valor4Cidade / valor4Total) * 100 : 0,
                        Valor5 = valor5Cidade,
                        Valor5Percentual = valor5Total != 0 ? (float)(valor5Cidade / valor5Total) * 100 : 0,
                        Margem = valorCidade == 0 ? 0 : (float)(rentabilidadeCidade / valorCidade),
                        TicketMedio = pedidos > 0 ? (valorCidade / pedidos) : 0,
                        DiasEntrePedidos = pedidos > 0 ? ((dataPrimeiraCompra.DiasAte(dataUltimaCompra) * 1.0) / pedidos) : null,
                        ValorMedioPorDia = valorCidade / diasDesdePrimeiraCompra,
                        DiasUltimaVenda = dataUltimaCompra.DiasAte(dataFinalFiltro),
                        ValorUltimaVenda = CalculaValorUltimaVenda(vendas, vendasProduto, dataUltimaCompra),
                        PrecoMedioProduto = (quantidadeCidade > 0) ? (valorCidade / Convert.ToDecimal(quantidadeCidade)) : 0
                    }).Select(c =>
                    {
                        // The counter is a captured local, so it is shared by every enumeration of
                        // the returned sequence, and a second pass keeps counting from where the
                        // first stopped.
                        cidadesProcessadas++;
                        if (cidadesProcessadas % incrementarACadaQuantosCidades == 0)
                        {
                            // Reports a fraction from 0 to 1 of all cities. Cities without sales
                            // produce no row and are never counted, so the last report can stay
                            // below 1.
                            progresso.Report(cidadesProcessadas / totalCidades);
                        }
                        return c;
                    });
        }

        /// <summary>
        /// A settable display flag that starts at true. Unlike the init-only figures, it can change
        /// after Lista builds the row.
        /// </summary>
        public bool Visivel { get; set; } = true;
    }
}
