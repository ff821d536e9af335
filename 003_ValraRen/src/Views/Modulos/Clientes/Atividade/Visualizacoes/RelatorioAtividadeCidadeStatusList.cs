/*
 * Builds the rows of the activity-type report. Lista filters the city-to-type links to the
 * selected types and computes totals over the whole database. It then joins cities, clients, sales
 * and sale lines, and groups them by type into one RelatorioAtividadeCidadeStatusList per type.
 * Each row carries distinct counts of cities, clients and orders, sums of the sale-line measures
 * and, optionally, each of these as a share of the totals. The result is a deferred query, so the
 * join runs only when the caller enumerates it.
 */
using ValraRen.Helpers;
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Views.Modulos.Clientes.Atividade.Visualizacoes
{
    /// <summary>
    /// One row of the activity-type report. Lista sets the counts and sums, and the percentages
    /// when asked; the average, margin, ticket, price and Visivel fields keep their defaults.
    /// </summary>
    public class RelatorioAtividadeCidadeStatusList
    {
        /// <summary>
        /// Grouping key of the row; rows come out ordered by its enum value.
        /// </summary>
        public eTipoAtividade Tipo { get; set; }
        
        /// <summary>
        /// Computed from Tipo on every read and has no setter, so it always follows Tipo.
        /// </summary>
        [PesquisavelNaView]
        public string DescricaoTipo => Tipo.GetDescricaoFeminino();

        /// <summary>
        /// Distinct cities linked to this type that have at least one client with a sale line; a
        /// city linked to several selected types counts in each of their rows.
        /// </summary>
        public int QuantidadeCidades { get; set; }

        /// <summary>
        /// Share of all cities in the database: 3 of 12 gives 3f / 12 * 100 = 25. The float cast
        /// before dividing keeps integer division from yielding 0.
        /// </summary>
        public float PercentualCidades { get; set; }
        public int QuantidadeClientes { get; set; }
        public float PercentualClientes { get; set; }
        /// <summary>
        /// Set to zero instead of summed when the database-wide value total is zero, which includes
        /// the case where PossuiValor is false; Rentabilidade follows the same rule.
        /// </summary>
        public decimal Valor { get; set; }
        public float PercentualValor { get; set; }
        public decimal Rentabilidade { get; set; }
        public float PercentualRentabilidade { get; set; }
        public double Quantidade { get; set; }
        public float PercentualQuantidade { get; set; }
        public decimal ValorMedioCidade { get; set; }
        public decimal RentabilidadeMediaCidade { get; set; }
        public double QuantidadeMediaCidade { get; set; }
        /// <summary>
        /// Summed whatever PossuiLitros says, but its percentage stays 0 when that flag is false
        /// because the total is then zero; Quilos, Metros and Valor1 to Valor5 behave the same way.
        /// </summary>
        public double Litros { get; set; }
        public float PercentualLitros { get; set; }
        public double LitrosMediaCliente { get; set; }
        public double Quilos { get; set; }
        public float PercentualQuilos { get; set; }
        public double QuilosMediaCidade { get; set; }
        public double Metros { get; set; }
        public float PercentualMetros { get; set; }
        public double MetrosMediaCidade { get; set; }
        public decimal Valor1 { get; set; }
        public float Valor1Percentual { get; set; }
        public decimal Valor1MediaCidade { get; set; }
        public decimal Valor2 { get; set; }
        public float Valor2Percentual { get; set; }
        public decimal Valor2MediaCidade { get; set; }
        public decimal Valor3 { get; set; }
        public float Valor3Percentual { get; set; }
        public decimal Valor3MediaCidade { get; set; }
        public decimal Valor4 { get; set; }
        public float Valor4Percentual { get; set; }
        public decimal Valor4MediaCidade { get; set; }
        public decimal Valor5 { get; set; }
        public float Valor5Percentual { get; set; }
        public decimal Valor5MediaCidade { get; set; }
        /// <summary>
        /// Distinct sale IDs, so an order with several product lines counts once, while the measure
        /// sums add every line.
        /// </summary>
        public int Pedidos { get; set; }
        public float PedidosPercentual { get; set; }
        public float Margem { get; set; }
        public decimal TicketMedio { get; set; }
        public decimal PrecoMedioProduto { get; set; }

        public bool Visivel { get; set; } 

        /// <summary>
        /// Returns one row per selected type that reaches at least one sale line through city,
        /// client and sale; types with none are left out rather than given zero rows. progresso may
        /// be null.
        /// </summary>
        public static IEnumerable<RelatorioAtividadeCidadeStatusList> Lista(Database virtualDatabase, eTipoAtividade[] tiposSelecionados, List<ElementoTipoAtividade> cidadesTipos, bool calculaPercentual, IProgress<double> progresso)
        {
            // A null database stops here, before any totals are read.
            if(virtualDatabase == null)
                throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));
            // The totals here cover the whole database, not only the selected types. The
            // percentage fields are filled only when calculaPercentual is true.
            var totalCidades = virtualDatabase.Cidades.Count();
            // When PossuiValor is false the total is zero, which skips the sum here and, in the
            // query, zeroes the group values and their percentage.
            decimal valorTotal = virtualDatabase.PossuiValor ? virtualDatabase.VendasProduto.Sum(v => v.Valor) : decimal.Zero;
            decimal rentabilidadeTotal = virtualDatabase.PossuiRentabilidade ? virtualDatabase.VendasProduto.Sum(v => v.Rentabilidade) : decimal.Zero;
            // Quantidade has no availability flag, so it is always summed.
            double quantidadeTotal = virtualDatabase.VendasProduto.Sum(v => v.Quantidade);
            double litrosTotal = virtualDatabase.PossuiLitros ? virtualDatabase.VendasProduto.Sum(v => v.Litros) : 0;
            double quilosTotal = virtualDatabase.PossuiQuilos ? virtualDatabase.VendasProduto.Sum(v => v.Quilos) : 0;
            double metrosTotal = virtualDatabase.PossuiMetros ? virtualDatabase.VendasProduto.Sum(v => v.Metros) : 0;
            decimal valor1Total = virtualDatabase.PossuiValor1 ? virtualDatabase.VendasProduto.Sum(v => v.Valor1) : decimal.Zero;
            decimal valor2Total = virtualDatabase.PossuiValor2 ? virtualDatabase.VendasProduto.Sum(v => v.Valor2) : decimal.Zero;
            decimal valor3Total = virtualDatabase.PossuiValor3 ? virtualDatabase.VendasProduto.Sum(v => v.Valor3) : decimal.Zero;
            decimal valor4Total = virtualDatabase.PossuiValor4 ? virtualDatabase.VendasProduto.Sum(v => v.Valor4) : decimal.Zero;
            decimal valor5Total = virtualDatabase.PossuiValor5 ? virtualDatabase.VendasProduto.Sum(v => v.Valor5) : decimal.Zero;
            var clientesTotal = virtualDatabase.Clientes.Count();
            // Only links whose type is selected enter the join. A repeated link with the same
            // element and type joins the same sales twice, which doubles the sums while the
            // distinct counts stay the same.
            var lat = cidadesTipos.Where(x => tiposSelecionados.Contains(x.TipoAtividade)).ToList();
            // Counts every sale, including those whose client or city has no selected type, so
            // PedidosPercentual is a share of all orders.
            int pedidosTotal = virtualDatabase.Vendas.Count();
            
            // Reported before the query runs; the join happens later, when the result is
            // enumerated, and nothing in this method reports further progress.
            progresso?.Report(0.5);

            // Inner joins give each group one element per sale line, so a group exists only if at
            // least one city, client and sale exist; this keeps totalCidades, clientesTotal and
            // pedidosTotal above zero for the divisions that have no guard.
            return from tipo in lat
                   join cidade in virtualDatabase.Cidades on tipo.ElementoID equals cidade.ID
                   join cliente in virtualDatabase.Clientes on cidade.ID equals cliente.CidadeID
                   join venda in virtualDatabase.Vendas on cliente.ID equals venda.ClienteID
                   join vendaProduto in virtualDatabase.VendasProduto on venda.ID equals vendaProduto.VendaID
                   group new { cliente, vendaProduto, venda, cidade } by tipo.TipoAtividade into g
                   let quantidadeClientes = g.Select(s => s.cliente.ID).Distinct().Count()
                   let quantidadeCidades = g.Select(s => s.cidade.ID).Distinct().Count()
                   let valor = valorTotal == decimal.Zero ? decimal.Zero : g.Sum(v => v.vendaProduto.Valor)
                   let rentabilidade = rentabilidadeTotal == decimal.Zero ? decimal.Zero : g.Sum(v => v.vendaProduto.Rentabilidade)
                   let quantidade = g.Sum(v => v.vendaProduto.Quantidade)
                   let litros = g.Sum(v => v.vendaProduto.Litros)
                   let quilos = g.Sum(v => v.vendaProduto.Quilos)
                   let metros = g.Sum(v => v.vendaProduto.Metros)
                   let valor1 = g.Sum(v => v.vendaProduto.Valor1)
                   let valor2 = g.Sum(v => v.vendaProduto.Valor2)
                   let valor3 = g.Sum(v => v.vendaProduto.Valor3)
                   let valor4 = g.Sum(v => v.vendaProduto.Valor4)
                   let valor5 = g.Sum(v => v.vendaProduto.Valor5)
                   let pedidos = g.Select(v => v.venda.ID).Distinct().Count()
                   orderby g.Key
                   select new RelatorioAtividadeCidadeStatusList
                   {
                       // Every percentage is 0 when calculaPercentual is false, and the
                       // measure-based ones are also 0 when their total is zero. Otherwise, litros
                       // 40 of a litrosTotal of 160 gives 40f / 160f * 100 = 25.
                       Tipo = g.Key,
                       QuantidadeCidades = quantidadeCidades,
                       PercentualCidades = calculaPercentual ? (float)quantidadeCidades / totalCidades * 100 : 0,
                       QuantidadeClientes = quantidadeClientes,
                       PercentualClientes = calculaPercentual ? (float)quantidadeClientes / clientesTotal * 100 : 0,
                       Valor = valor,
                       PercentualValor = calculaPercentual && valorTotal != 0 ? (float)valor / (float)valorTotal * 100 : 0,
                       Rentabilidade = rentabilidade,
                       PercentualRentabilidade = calculaPercentual && rentabilidadeTotal != 0 ? (float)rentabilidade / (float)rentabilidadeTotal * 100 : 0,
                       Quantidade = quantidade,
                       PercentualQuantidade = calculaPercentual && quantidadeTotal != 0 ? (float)quantidade / (float)quantidadeTotal * 100 : 0,
                       Litros = litros,
                       PercentualLitros = calculaPercentual && litrosTotal != 0 ? (float)litros / (float)litrosTotal * 100 : 0,
                       Quilos = quilos,
                       PercentualQuilos = calculaPercentual && quilosTotal != 0 ? (float)quilos / (float)quilosTotal * 100 : 0,
                       Metros = metros,
                       PercentualMetros = calculaPercentual && metrosTotal != 0 ? (float)metros / (float)metrosTotal * 100 : 0,
                       Valor1 = valor1,
                       Valor1Percentual = calculaPercentual && valor1Total != 0 ? (float)valor1 / (float)valor1Total * 100 : 0,
                       Valor2 = valor2,
                       Valor2Percentual = calculaPercentual && valor2Total != 0 ? (float)valor2 / (float)valor2Total * 100 : 0,
                       Valor3 = valor3,
                       Valor3Percentual = calculaPercentual && valor3Total != 0 ? (float)valor3 / (float)valor3Total * 100 : 0,
                       Valor4 = valor4,
                       Valor4Percentual = calculaPercentual && valor4Total != 0 ? (float)valor4 / (float)valor4Total * 100 : 0,
                       Valor5 = valor5,
                       Valor5Percentual = calculaPercentual && valor5Total != 0 ? (float)valor5 / (float)valor5Total * 100 : 0,
                       Pedidos = pedidos,
                       PedidosPercentual = calculaPercentual ? (float)pedidos / pedidosTotal * 100 : 0,
                   };
        }
    }
}
