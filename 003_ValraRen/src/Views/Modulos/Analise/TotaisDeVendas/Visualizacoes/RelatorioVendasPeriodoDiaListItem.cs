/*
 * Builds one sales-report row per issue date by joining product-level sale lines to their sales,
 * grouping them by the sale's issue date, and summing values, profitability and measures for each
 * day. Grand totals over all product lines are computed first and used as denominators, so each
 * day's figures also appear as a share of the whole period. The result is a deferred LINQ query
 * ordered by date: the grand totals are summed when Lista is called, but the per-day work runs
 * only when the caller enumerates it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Extensions;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes
{
	/// <summary>
	/// One row of the per-day sales report, holding absolute totals, period shares and derived
	/// averages for a single date.
	/// </summary>
	public class RelatorioVendasPeriodoDiaListItem
	{
		public DateOnly Data { get; set; }
		public string DiaDaSemana { get; set; }
		public int Pedidos { get; set; }
		public int Produtos { get; set; }
		public int Clientes { get; set; }
		public decimal ValorTotal { get; set; }
		/// <summary>
		/// Percentual fields are fractions of the grand total, not multiplied by 100; a day with
		/// Valor 300 out of 1200 gets 0.25.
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
		public float Margem { get; set; }
		public decimal TicketMedio { get; set; }
		public decimal PrecoMedioProduto { get; set; }
		public decimal ValorPorDia { get; set; }
		/// <summary>
		/// Lista sets this to true on every row it builds.
		/// </summary>
		public bool Visivel { get; set; }

		public static IEnumerable<RelatorioVendasPeriodoDiaListItem> Lista(Database virtualDatabase, IProgress<double> progresso)
		{
			// Counts distinct issue dates among all sales.
			var quantidadeItens = virtualDatabase.Vendas.Select(x => x.Emissao).Distinct().Count();
			// Integer division gives one step per hundredth of the dates, floored at 1: 250 dates
			// give 2, while 40 dates give 0, which the next line raises to 1.
			var incrementarACadaQuantosItens = quantidadeItens / 100;
			if (incrementarACadaQuantosItens == 0) incrementarACadaQuantosItens = 1;
			var itensProcessados = 0.0;

			// These sums cover every product line, including lines whose VendaID matches no sale.
			// The inner join below drops such lines from the daily groups, so daily shares then
			// add up to less than 1.
			var valorTotal = virtualDatabase.VendasProduto.Sum(v => v.Valor);
			var rentabilidadeTotal = virtualDatabase.VendasProduto.Sum(v => v.Rentabilidade);
			var quantidadeTotal = virtualDatabase.VendasProduto.Sum(v => v.Quantidade);
			var quilosTotal = virtualDatabase.VendasProduto.Sum(v => v.Quilos);
			var litrosTotal = virtualDatabase.VendasProduto.Sum(v => v.Litros);
			var metrosTotal = virtualDatabase.VendasProduto.Sum(v => v.Metros);
			var valor1Total = virtualDatabase.VendasProduto.Sum(v => v.Valor1);
			var valor2Total = virtualDatabase.VendasProduto.Sum(v => v.Valor2);
			var valor3Total = virtualDatabase.VendasProduto.Sum(v => v.Valor3);
			var valor4Total = virtualDatabase.VendasProduto.Sum(v => v.Valor4);
			var valor5Total = virtualDatabase.VendasProduto.Sum(v => v.Valor5);

			// A product line appears once per matching sale. A sale with several product lines
			// therefore recurs in its group, so sales are de-duplicated with Distinct and orders
			// are counted by distinct ID.
			return from vendasProduto in virtualDatabase.VendasProduto
				   join vendas in virtualDatabase.Vendas on vendasProduto.VendaID equals vendas.ID
				   group new { vendasProduto, vendas } by vendas.Emissao into g
				   orderby g.Key
				   let vendas = g.Select(s => s.vendas).Distinct().ToList()
				   let vendasProduto = g.Select(s => s.vendasProduto).ToList()
				   let primeiraVenda = vendas.Min(v => v.Emissao)
				   let dataUltimaVenda = vendas.Max(v => v.Emissao)
				   let diasVendidos = dataUltimaVenda.Subtract(primeiraVenda).Days
				   let Valor = vendasProduto.Sum(v => v.Valor)
				   let Rentabilidade = vendasProduto.Sum(v => v.Rentabilidade)
				   let Quantidade = vendasProduto.Sum(v => v.Quantidade)
				   let Quilos = Convert.ToDouble(vendasProduto.Sum(v => v.Quilos))
				   let Litros = Convert.ToDouble(vendasProduto.Sum(v => v.Litros))
				   let Metros = Convert.ToDouble(vendasProduto.Sum(v => v.Metros))
				   let Valor1 = vendasProduto.Sum(v => v.Valor1)
				   let Valor2 = vendasProduto.Sum(v => v.Valor2)
				   let Valor3 = vendasProduto.Sum(v => v.Valor3)
				   let Valor4 = vendasProduto.Sum(v => v.Valor4)
				   let Valor5 = vendasProduto.Sum(v => v.Valor5)
				   let pedidos = g.Select(v => v.vendas.ID).Distinct().Count()
				   select new RelatorioVendasPeriodoDiaListItem
				   {
					   Data = g.Key,
					   DiaDaSemana = g.Key.ToString("dddd"),
					   Pedidos = pedidos,
					   Produtos = g.Select(v => v.vendasProduto.ProdutoID).Distinct().Count(),
					   Clientes = g.Select(v => v.vendas.ClienteID).Distinct().Count(),
					   ValorTotal = Valor,
					   ValorPercentual = (float)Valor / (float)valorTotal,
					   RentabilidadeTotal = Rentabilidade,
					   RentabilidadePercentual = (float)Rentabilidade / (float)rentabilidadeTotal,
					   Quantidade = Quantidade,
					   QuantidadePercentual = (float)Quantidade / (float)quantidadeTotal,
					   Quilos = Quilos,
					   QuilosPercentual = (float)Quilos / (float)quilosTotal,
					   Litros = Litros,
					   LitrosPercentual = (float)Litros / (float)litrosTotal,
					   Metros = Metros,
					   MetrosPercentual = (float)Metros / (float)metrosTotal,
					   Valor1 = Valor1,
					   Valor1Percentual = (float)Valor1 / (float)valor1Total,
					   Valor2 = Valor2,
					   Valor2Percentual = (float)Valor2 / (float)valor2Total,
					   Valor3 = Valor3,
					   Valor3Percentual = (float)Valor3 / (float)valor3Total,
					   Valor4 = Valor4,
					   Valor4Percentual = (float)Valor4 / (float)valor4Total,
					   Valor5 = Valor5,
					   Valor5Percentual = (float)Valor5 / (float)valor5Total,
					   Margem = (float)Rentabilidade / (float)Valor,
					   TicketMedio = Valor / pedidos,
					   PrecoMedioProduto = Quantidade != 0 ? Valor / (decimal)Quantidade : 0,
					   ValorPorDia = diasVendidos != 0 ? Valor / diasVendidos : Valor,
					   Visivel = true
				   };
		}
	}
}
