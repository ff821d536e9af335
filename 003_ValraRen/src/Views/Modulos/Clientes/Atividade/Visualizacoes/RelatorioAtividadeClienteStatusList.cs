/*
 * Builds a per-activity-type summary of client sales from an in-memory database. For each selected
 * activity type it totals sale-line value, profitability, quantity and optional measures, counts
 * distinct clients and orders, and turns each figure into a share of the database-wide total and a
 * per-client average. Lista computes the global totals right away, then returns a deferred LINQ
 * query whose rows are built only when the caller enumerates it. Each row is an instance of the
 * class itself, holding plain settable values plus a type description derived on read.
 */
using System;
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Extensions;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Views.Modulos.Clientes.Atividade.Visualizacoes
{
	public class RelatorioAtividadeClienteStatusList
	{
		public eTipoAtividade Tipo { get; set; }
		/// <summary>
		/// Computed on every read from Tipo through the GetDescription extension, so it follows any
		/// later change to Tipo.
		/// </summary>
		public string DescricaoTipo => Tipo.GetDescription();
		public int QuantidadeClientes { get; set; }
		public float PercentualClientes { get; set; }
		public decimal Valor { get; set; }
		public float PercentualValor { get; set; }
		public decimal ValorMedioCliente { get; set; }
		public decimal Rentabilidade { get; set; }
		public float PercentualRentabilidade { get; set; }
		public decimal RentabilidadeMediaCliente { get; set; }
		public double Quantidade { get; set; }
		public float PercentualQuantidade { get; set; }
		public double QuantidadeMediaCliente { get; set; }
		public double Litros { get; set; }
		public float PercentualLitros { get; set; }
		public double LitrosMediaCliente { get; set; }
		public double Quilos { get; set; }
		public float PercentualQuilos { get; set; }
		public double QuilosMediaCliente { get; set; }
		public double Metros { get; set; }
		public float PercentualMetros { get; set; }
		public double MetrosMediaCliente { get; set; }
		public decimal Valor1 { get; set; }
		public float Valor1Percentual { get; set; }
		public decimal Valor1MediaCliente { get; set; }
		public decimal Valor2 { get; set; }
		public float Valor2Percentual { get; set; }
		public decimal Valor2MediaCliente { get; set; }
		public decimal Valor3 { get; set; }
		public float Valor3Percentual { get; set; }
		public decimal Valor3MediaCliente { get; set; }
		public decimal Valor4 { get; set; }
		public float Valor4Percentual { get; set; }
		public decimal Valor4MediaCliente { get; set; }
		public decimal Valor5 { get; set; }
		public float Valor5Percentual { get; set; }
		public decimal Valor5MediaCliente { get; set; }
		public int Pedidos { get; set; }
		public float PedidosPercentual { get; set; }
		public float Margem { get; set; }
		public decimal TicketMedio { get; set; }
		/// <summary>
		/// Average, over the row's clients, of the number of days between each client's first and
		/// last sale; a client with one sale date contributes 0.
		/// </summary>
		public double TempoDeVida { get; set; }
		/// <summary>
		/// Lista sets this to true for each row it builds.
		/// </summary>
		public bool Visivel { get; set; }

		/// <summary>
		/// Throws when the database is null and returns null rather than an empty sequence when
		/// there are no sales, so callers must handle both. Rows appear only for selected types
		/// that have at least one client with a sale carrying product lines, and they are ordered
		/// by the enum value of the type.
		/// </summary>
		public static IEnumerable<RelatorioAtividadeClienteStatusList> Lista(Database virtualDatabase, eTipoAtividade[] tiposSelecionados, List<ElementoTipoAtividade> clientesTipos, bool calculaColunasPercentual, IProgress<double> progresso)
		{
			if (virtualDatabase is null)
				throw new ArgumentException("Database obrigatório", nameof(virtualDatabase));

			if (!virtualDatabase.Vendas.Any()) return null;

			// Denominators cover the whole database, not just the selected types, so each
			// percentage is a share of everything. A client listed under several types counts
			// toward each, so percentages across rows need not add up to 100.
			var totalClientes = virtualDatabase.Clientes.Count();
			var valorTotal = virtualDatabase.VendasProduto.Sum(v => v.Valor);
			var rentabilidadeTotal = virtualDatabase.VendasProduto.Sum(v => v.Rentabilidade);
			var quantidadeTotal = virtualDatabase.VendasProduto.Sum(v => v.Quantidade);
			// Optional measures are summed only when the database flags them; otherwise the total
			// is 0. A zero total later skips the group sum and yields 0 for that measure's sum,
			// percentage and average. A flagged measure whose lines sum to exactly 0 is handled
			// the same way.
			var litrosTotal = virtualDatabase.PossuiLitros ? virtualDatabase.VendasProduto.Sum(v => v.Litros) : 0;
			var quilosTotal = virtualDatabase.PossuiQuilos ? virtualDatabase.VendasProduto.Sum(v => v.Quilos) : 0;
			var metrosTotal = virtualDatabase.PossuiMetros ? virtualDatabase.VendasProduto.Sum(v => v.Metros) : 0;
			var valor1Total = virtualDatabase.PossuiValor1 ? virtualDatabase.VendasProduto.Sum(v => v.Valor1) : 0;
			var valor2Total = virtualDatabase.PossuiValor2 ? virtualDatabase.VendasProduto.Sum(v => v.Valor2) : 0;
			var valor3Total = virtualDatabase.PossuiValor3 ? virtualDatabase.VendasProduto.Sum(v => v.Valor3) : 0;
			var valor4Total = virtualDatabase.PossuiValor4 ? virtualDatabase.VendasProduto.Sum(v => v.Valor4) : 0;
			var valor5Total = virtualDatabase.PossuiValor5 ? virtualDatabase.VendasProduto.Sum(v => v.Valor5) : 0;
			var pedidosTotal = virtualDatabase.Vendas.Count();

			// Reported after the eager totals; the query below runs later, when the result is
			// enumerated.
			progresso?.Report(0.5);

			// Inner joins drop clients without sales and sales without product lines. A client
			// listed twice under the same type in clientesTipos has each sale line joined twice,
			// which doubles the sums while the distinct client and order counts stay unchanged.
			// Because the query is deferred, tiposSelecionados and clientesTipos are read at
			// enumeration time.
			var resultado = from tipo in clientesTipos
							where tiposSelecionados.Contains(tipo.TipoAtividade)
							join cliente in virtualDatabase.Clientes on tipo.ElementoID equals cliente.ID
							join venda in virtualDatabase.Vendas on cliente.ID equals venda.ClienteID
							join vendaProduto in virtualDatabase.VendasProduto on venda.ID equals vendaProduto.VendaID
							group new { cliente, vendaProduto, venda } by tipo.TipoAtividade into g
							let clientes = g.Select(s => s.cliente.ID).Distinct().Count()
							let valor = g.Sum(v => v.vendaProduto.Valor)
							let rentabilidade = g.Sum(v => v.vendaProduto.Rentabilidade)
							let quantidade = g.Sum(v => v.vendaProduto.Quantidade)
							let litros = litrosTotal == 0 ? 0 : g.Sum(v => v.vendaProduto.Litros)
							let quilos = quilosTotal == 0 ? 0 : g.Sum(v => v.vendaProduto.Quilos)
							let metros = metrosTotal == 0 ? 0 : g.Sum(v => v.vendaProduto.Metros)
							let valor1 = valor1Total == 0 ? 0 : g.Sum(v => v.vendaProduto.Valor1)
							let valor2 = valor2Total == 0 ? 0 : g.Sum(v => v.vendaProduto.Valor2)
							let valor3 = valor3Total == 0 ? 0 : g.Sum(v => v.vendaProduto.Valor3)
							let valor4 = valor4Total == 0 ? 0 : g.Sum(v => v.vendaProduto.Valor4)
							let valor5 = valor5Total == 0 ? 0 : g.Sum(v => v.vendaProduto.Valor5)
							let pedidos = g.Select(v => v.venda.ID).Distinct().Count()
							orderby g.Key
							select new RelatorioAtividadeClienteStatusList
							{
								// Example: a type with 4 distinct clients, sale lines worth 250
								// against a database total of 1000, profitability 50 and 5
								// distinct orders gets PercentualValor 25, ValorMedioCliente 62.5,
								// Margem 20 and TicketMedio 50. Margem divides in decimal before
								// casting to float. For TempoDeVida, one client whose sales span
								// day numbers 100 to 130 and another with a single sale date
								// average to 15.
								Tipo = g.Key,
								QuantidadeClientes = clientes,
								PercentualClientes = (float)clientes / totalClientes * 100,
								Valor = valor,
								PercentualValor = valorTotal == 0 ? 0 : (float)valor / (float)valorTotal * 100,
								ValorMedioCliente = clientes == 0 ? 0 : valor / (decimal)clientes,
								Rentabilidade = rentabilidade,
								PercentualRentabilidade = rentabilidadeTotal == 0 ? 0 : (float)rentabilidade / (float)rentabilidadeTotal * 100,
								RentabilidadeMediaCliente = clientes == 0 ? 0 : rentabilidade / (decimal)clientes,
								Quantidade = quantidade,
								PercentualQuantidade = quantidadeTotal == 0 ? 0 : (float)quantidade / (float)quantidadeTotal * 100,
								QuantidadeMediaCliente = clientes == 0 ? 0 : (double)quantidade / (double)clientes,
								Litros = litros,
								PercentualLitros = litrosTotal == 0 ? 0 : (float)litros / (float)litrosTotal * 100,
								LitrosMediaCliente = clientes == 0 ? 0 : litros / clientes,
								Quilos = quilos,
								PercentualQuilos = quilosTotal == 0 ? 0 : (float)quilos / (float)quilosTotal * 100,
								QuilosMediaCliente = clientes == 0 ? 0 : quilos / clientes,
								Metros = metros,
								PercentualMetros = metrosTotal == 0 ? 0 : (float)metros / (float)metrosTotal * 100,
								MetrosMediaCliente = clientes == 0 ? 0 : metros / clientes,
								Valor1 = valor1,
								Valor1Percentual = valor1Total == 0 ? 0 : (float)valor1 / (float)valor1Total * 100,
								Valor1MediaCliente = clientes == 0 ? 0 : valor1 / clientes,
								Valor2 = valor2,
								Valor2Percentual = valor2Total == 0 ? 0 : (float)valor2 / (float)valor2Total * 100,
								Valor2MediaCliente = clientes == 0 ? 0 : valor2 / clientes,
								Valor3 = valor3,
								Valor3Percentual = valor3Total == 0 ? 0 : (float)valor3 / (float)valor3Total * 100,
								Valor3MediaCliente = clientes == 0 ? 0 : valor3 / clientes,
								Valor4 = valor4,
								Valor4Percentual = valor4Total == 0 ? 0 : (float)valor4 / (float)valor4Total * 100,
								Valor4MediaCliente = clientes == 0 ? 0 : valor4 / clientes,
								Valor5 = valor5,
								Valor5Percentual = valor5Total == 0 ? 0 : (float)valor5 / (float)valor5Total * 100,
								Valor5MediaCliente = clientes == 0 ? 0 : valor5 / clientes,
								Pedidos = pedidos,
								PedidosPercentual = (float)pedidos / pedidosTotal * 100f,
								Margem = valor == 0 ? 0 : (float)(rentabilidade / valor * 100),
								TicketMedio = pedidos == 0 ? 0 : valor / pedidos,
								TempoDeVida = g.GroupBy(x => x.cliente.ID).Average(c => (double)(c.Max(x => x.venda.Emissao).DayNumber - c.Min(x => x.venda.Emissao).DayNumber)),
								Visivel = true
							};
			// Returns the query without running it; each enumeration reruns the joins and grouping
			// and creates new row objects.
			return resultado;
		}
	}
}
