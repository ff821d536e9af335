/*
 * Produces one row of sales totals per entity of a chosen kind, built from the sale lines of a
 * virtual database. Lista asks EntidadeFactory for a set matching the type and takes that set's
 * sale lines, each tagged with its entity. It joins them to the database's sale lines and sales
 * and groups them by entity. Database-wide totals, computed first and gated by the Possui flags,
 * are the denominators for each row's percentage columns. CalculaValorUltimaVenda supplies the
 * value of each group's latest sale day, and rows come back ordered by entity name.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.VirtualDatabase.Services;
using ValraRen.VirtualDatabase.Model;
using Cyreren.Services.Model;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes
{
    /// <summary>
    /// One report row; the Percentual fields are on a 0 to 100 scale relative to the whole
    /// database.
    /// </summary>
    public class RelatorioVendasDetalheList
    {
        public string Nome { get; set; }
        public int RepresentanteID { get; set; }
        public int Pedidos { get; set; }
        public int Produtos { get; set; }
        public int Clientes { get; set; }
        public decimal ValorTotal { get; set; }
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
        /// A plain ratio of profitability to value, not multiplied by 100: 150 over 1000 gives
        /// 0.15, and a zero value gives 0.
        /// </summary>
        public float Margem { get; set; }
        public decimal TicketMedio { get; set; }
        /// <summary>
        /// Null when the entity has a single order, since there is no interval between orders.
        /// </summary>
        public double? DiasEntrePedidos { get; set; }
        public decimal ValorMedioPorDia { get; set; }
        /// <summary>
        /// Days from the last order to the end of the selected range: a range ending on the 31st
        /// and a last order on the 25th give 6.
        /// </summary>
        public int DiasUltimaVenda { get; set; }
        public decimal ValorUltimaVenda { get; set; }
        public decimal PrecoMedioProduto { get; set; }
        public bool Visivel { get; set; } = true;

        /// <summary>
        /// Sums the line values of every sale issued on dataUltimaPedido, so two sales on that same
        /// last day are added together. Passing the group's distinct sales keeps a line from being
        /// counted once per repeated sale entry in the join.
        /// </summary>
        private static decimal CalculaValorUltimaVenda(List<Venda> vendas, List<VendaProduto> vendasProduto, DateOnly dataUltimaPedido)
        {
            return vendas.Join(vendasProduto, v => v.ID, vp => vp.VendaID, (v, vp) => new { v, vp })
                         .Where(a => a.v.Emissao == dataUltimaPedido)
                         .Select(a => a.vp.Valor)
                         .Sum(c => c);
        }

        /// <summary>
        /// The sale lines are fetched and materialised at once, blocking on the asynchronous call.
        /// The returned query is deferred, though: the joins, grouping and per-row arithmetic run
        /// only when the caller enumerates, and they read the database's VendasProduto and Vendas
        /// collections at that moment.
        /// </summary>
        public static IEnumerable<RelatorioVendasDetalheList> Lista(Database virtualDatabase, eTipo tipo, IProgress<double> progresso)
        {
            var conjunto = EntidadeFactory.GetNovaInstanciaDeEntidade(tipo);
            var vendasProdutos = conjunto.GetVendasProdutosAsync(virtualDatabase, true).Result.ToList();

            var totalItens = conjunto.Lista(virtualDatabase).Count();
            var incrementarACadaQuantosItens = totalItens / 100;

            if (incrementarACadaQuantosItens == 0)
                incrementarACadaQuantosItens = 1;

            double itensProcessados = 0;

            // Grand totals over every sale line in the database. A measure whose Possui flag is
            // off stays zero, and its percentage column is then set to 0 instead of being divided.
            decimal valorTotal = virtualDatabase.PossuiValor ? virtualDatabase.VendasProduto.Sum(v => v.Valor) : decimal.Zero;
            decimal rentabilidadeTotal = virtualDatabase.PossuiRentabilidade ? virtualDatabase.VendasProduto.Sum(v => v.Rentabilidade) : decimal.Zero;
            double quantidadeTotal = virtualDatabase.VendasProduto.Sum(v => v.Quantidade);
            double quilosTotal = virtualDatabase.PossuiQuilos ? virtualDatabase.VendasProduto.Sum(v => v.Quilos) : 0;
            double litrosTotal = virtualDatabase.PossuiLitros ? virtualDatabase.VendasProduto.Sum(v => v.Litros) : 0;
            double metrosTotal = virtualDatabase.PossuiMetros ? virtualDatabase.VendasProduto.Sum(v => v.Metros) : 0;
            decimal valor1Total = virtualDatabase.PossuiValor1 ? virtualDatabase.VendasProduto.Sum(v => v.Valor1) : decimal.Zero;
            decimal valor2Total = virtualDatabase.PossuiValor2 ? virtualDatabase.VendasProduto.Sum(v => v.Valor2) : decimal.Zero;
            decimal valor3Total = virtualDatabase.PossuiValor3 ? virtualDatabase.VendasProduto.Sum(v => v.Valor3) : decimal.Zero;
            decimal valor4Total = virtualDatabase.PossuiValor4 ? virtualDatabase.VendasProduto.Sum(v => v.Valor4) : decimal.Zero;
            decimal valor5Total = virtualDatabase.PossuiValor5 ? virtualDatabase.VendasProduto.Sum(v => v.Valor5) : decimal.Zero;
            // Captured once so each row can count the days since its last order.
            DateOnly dataFinalFiltro = virtualDatabase.DataFinalSelecionada;

            // Each grouped item pairs an entity's sale line with its sale, so after Distinct,
            // vendasDoGrupo holds the entity's orders and its count is Pedidos. diasEntrePedidos
            // spreads the first-to-last span over the gaps between orders: days 0 and 30 with 4
            // orders give 30 / 3 = 10. With one order the divisor is zero, so that value is
            // replaced by null and valorMedioPorDia falls back to the full value. Orders all on
            // one day also fall back; otherwise a value of 900 over a 30-day span gives 30 per
            // day.
            return
                from vpe in vendasProdutos
                join vendasProduto in virtualDatabase.VendasProduto on vpe.VendaProduto.ID equals vendasProduto.ID
                join vendas in virtualDatabase.Vendas on vendasProduto.VendaID equals vendas.ID
                group new { vpe, vendasProduto, vendas } by vpe.Entidade into g
                let vendasDoGrupo = g.Select(s => s.vendas).Distinct().ToList()
                let vendasProdutoDoGrupo = g.Select(s => s.vendasProduto).ToList()
                let dataPrimeiroPedido = (from v in vendasDoGrupo select v.Emissao).Min()
                let dataUltimoPedido = (from v in vendasDoGrupo select v.Emissao).Max()
                let valor = vendasProdutoDoGrupo.Sum(v => v.Valor)
                let rentabilidade = g.Select(s => s.vendasProduto).Sum(v => v.Rentabilidade)
                let quantidade = g.Select(s => s.vendasProduto).Sum(v => v.Quantidade)
                let quilos = g.Select(s => s.vendasProduto).Sum(v => v.Quilos)
                let litros = g.Select(s => s.vendasProduto).Sum(v => v.Litros)
                let metros = g.Select(s => s.vendasProduto).Sum(v => v.Metros)
                let valor1 = g.Select(s => s.vendasProduto).Sum(v => v.Valor1)
                let valor2 = g.Select(s => s.vendasProduto).Sum(v => v.Valor2)
                let valor3 = g.Select(s => s.vendasProduto).Sum(v => v.Valor3)
                let valor4 = g.Select(s => s.vendasProduto).Sum(v => v.Valor4)
                let valor5 = g.Select(s => s.vendasProduto).Sum(v => v.Valor5)
                let clientes = g.Select(v => v.vendas.ID).Distinct().Count()
                let produtos = vendasProdutoDoGrupo.Select(x => x.ProdutoID).Distinct().Count()
                let valorUltimaVenda = CalculaValorUltimaVenda(vendasDoGrupo, vendasProdutoDoGrupo, dataUltimoPedido)
                let diasUltimaVenda = (dataFinalFiltro.DayNumber - dataUltimoPedido.DayNumber)
                let diasEntrePedidos = (dataUltimoPedido.DayNumber - dataPrimeiroPedido.DayNumber) / (1d * vendasDoGrupo.Count() - 1d)
                let valorMedioPorDia = vendasDoGrupo.Count() == 1 || diasEntrePedidos == 0d ? valor : valor / (dataUltimoPedido.DayNumber - dataPrimeiroPedido.DayNumber)
                orderby g.Key.Nome

                select new RelatorioVendasDetalheList
                {
                    // ValorPercentual and RentabilidadePercentual divide by the total floored at
                    // 1, so a value of 250 against a total of 1000 gives 25. TicketMedio divides
                    // by the order count, which is at least 1 in any group. PrecoMedioProduto
                    // divides value by quantity floored at 1, so 100 over a quantity of 0.5 gives
                    // 100. Clientes counts the distinct client IDs of the entity's sales.
                    Nome = g.Key.Nome,
                    Pedidos = vendasDoGrupo.Count(),
                    Produtos = produtos,
                    Clientes = g.Select(c => c.vendas.ClienteID).Distinct().Count(),
                    ValorTotal = valor,
                    ValorPercentual = (float)((valor / Math.Max(1, valorTotal)) * 100),
                    RentabilidadeTotal = rentabilidade,
                    RentabilidadePercentual = (float)((rentabilidade / Math.Max(1, rentabilidadeTotal)) * 100),
                    TicketMedio = valor / vendasDoGrupo.Count(),
                    Margem = valor == 0 ? 0 : (float)(rentabilidade / valor),
                    Quantidade = quantidade,
                    QuantidadePercentual = (float)((quantidade / (float)quantidadeTotal) * 100),
                    Quilos = quilos,
                    QuilosPercentual = virtualDatabase.PossuiQuilos ? (float)((quilos / quilosTotal) * 100) : 0,
                    Litros = litros,
                    LitrosPercentual = virtualDatabase.PossuiLitros ? (float)((litros / litrosTotal) * 100) : 0,
                    Metros = metros,
                    MetrosPercentual = virtualDatabase.PossuiMetros ? (float)((metros / metrosTotal) * 100) : 0,
                    Valor1 = valor1,
                    Valor1Percentual = virtualDatabase.PossuiValor1 ? (float)((valor1 / valor1Total) * 100) : 0,
                    Valor2 = valor2,
                    Valor2Percentual = virtualDatabase.PossuiValor2 ? (float)((valor2 / valor2Total) * 100) : 0,
                    Valor3 = valor3,
                    Valor3Percentual = virtualDatabase.PossuiValor3 ? (float)((valor3 / valor3Total) * 100) : 0,
                    Valor4 = valor4,
                    Valor4Percentual = virtualDatabase.PossuiValor4 ? (float)((valor4 / valor4Total) * 100) : 0,
                    Valor5 = valor5,
                    Valor5Percentual = virtualDatabase.PossuiValor5 ? (float)((valor5 / valor5Total) * 100) : 0,
                    DiasUltimaVenda = diasUltimaVenda,
                    DiasEntrePedidos = vendasDoGrupo.Count() == 1 ? null : diasEntrePedidos,
                    ValorUltimaVenda = valorUltimaVenda,
                    ValorMedioPorDia = valorMedioPorDia,
                    PrecoMedioProduto = (valor / (decimal)Math.Max(1, quantidade))
                };
        }
    }
}
