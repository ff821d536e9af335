/*
 * Builds one report row per client from an in-memory database for the chosen activity types. Lista
 * first computes database-wide totals once. It then joins each client with its activity type,
 * sales, sale items, city, state and representatives, groups the joined rows by client, and fills
 * each row with sums, shares of those totals, key indicators and chance of loss. The result is a
 * deferred LINQ query: the joins, the per-row work and the progress reports run only when the
 * caller enumerates it, and run again on each enumeration.
 */
namespace ValraRen.Views.Modulos.Clientes.Atividade.Visualizacoes
{
	using System;
	using System.Collections.Generic;
	using System.Linq;
	using ValraRen.Model;
	using ValraRen.Services;
	using ValraRen.VirtualDatabase.DataModel;
	using Helpers.Extensions;
	using Cyreren.Helpers.Extensions;

	public class RelatorioAtividadeClienteList
	{
		#region Atividade

		public eTipoAtividade Tipo { get; init; }

		[PesquisavelNaView]
		public string DescricaoTipo => Tipo.GetDescription();

		#endregion

		#region Cliente

		public int ClienteID { get; init; }

		[PesquisavelNaView]
		public string Cliente { get; init; } = string.Empty;

		public string Latitude { get; init; } = string.Empty;

		public string Longitude { get; init; } = string.Empty;

		/// <summary>
		/// Lista always sets this to PrecisaoLocalizacao.Cidade.
		/// </summary>
		public PrecisaoLocalizacao PrecisaoLocalizacao { get; init; }

		public string Status { get; init; } = string.Empty;

		/// <summary>
		/// Null when the loss-chance result has no entry for the client; clients of type Inativo
		/// are not sent to that service.
		/// </summary>
		public float? ChancePerda { get; init; }

		[PesquisavelNaView]
		public string CNPJ { get; init; } = string.Empty;

		#region Representantes

		[PesquisavelNaView]
		public string Representantes { get; init; } = string.Empty;

		[PesquisavelNaView]
		public string UltimoRepresentante { get; init; } = string.Empty;

		#endregion

		#region Endereco

		[PesquisavelNaView]
		public string Endereco { get; init; } = string.Empty;

		[PesquisavelNaView]
		public string Bairro { get; init; } = string.Empty;

		[PesquisavelNaView]
		public string Cidade { get; init; } = string.Empty;

		[PesquisavelNaView]
		public string Estado { get; init; } = string.Empty;

		[PesquisavelNaView]
		public string CEP { get; init; } = string.Empty;

		#endregion

		#region Contatos

		[PesquisavelNaView]
		public string Email { get; init; } = string.Empty;

		[PesquisavelNaView]
		public string Telefone { get; init; } = string.Empty;

		[PesquisavelNaView]
		public string Observacoes { get; init; } = string.Empty;

		#endregion

		#endregion

		#region UltimaVenda

		public decimal ValorUltimaVenda { get; init; }

		/// <summary>
		/// Days from the last sale to the database's selected end date, e.g. last sale on March 1
		/// and end date March 31 gives 30.
		/// </summary>
		public int DiasUltimaVenda { get; init; }

		#endregion

		#region PrimeiraVenda

		public DateOnly DataUltimaVenda { get; init; }

		public DateOnly DataPrimeiraVenda { get; init; }

		#endregion

		#region ValoresVenda

		public decimal Valor { get; init; }

		/// <summary>
		/// Percentual fields hold a fraction, not a value times 100: 250 out of a 1000 total is
		/// stored as 0.25.
		/// </summary>
		public float ValorPercentual { get; init; }

		public decimal Rentabilidade { get; init; }

		public float RentabilidadePercentual { get; init; }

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

		public int Pedidos { get; init; }

		public float PedidosPercentual { get; init; }
		/// <summary>
		/// Count of distinct product IDs among the client's sale items.
		/// </summary>
		public int Produtos { get; set; }

		#endregion

		#region KPI

		public float Margem { get; init; }

		/// <summary>
		/// Valor divided by distinct orders, e.g. 900 over 3 orders gives 300. Each row comes from
		/// at least one joined sale, so the divisor is at least 1.
		/// </summary>
		public decimal TicketMedio { get; init; }

		/// <summary>
		/// Result of CalculadoraKPI.FrequenciaCompraEmDias rounded by Convert.ToInt32, fed with the
		/// number of distinct sale dates and the first and last sale dates.
		/// </summary>
		public int Frequencia { get; set; }

		public int TempoDeVida { get; init; }

		#endregion

		#region Auxiliares

		/// <summary>
		/// Lista sets this to true through its progress callback, which runs once for each row
		/// built.
		/// </summary>
		public bool Visivel { get; set; }

		#endregion

		public static IEnumerable<RelatorioAtividadeClienteList> Lista(Database virtualDatabase, eTipoAtividade[] tiposSelecionados,
			List<ElementoTipoAtividade> clientesTipos, IProgress<double> progresso, bool calculaColunasPercentuais)
		{
			// Progress is reported about every 1% of all clients. With 250 clients, integer
			// division gives 2, so a report is made after every second row.
			var totalClientes = virtualDatabase.Clientes.Count();
			var incrementarACadaQuantosClientes = totalClientes / 100;
			// With fewer than 100 clients the step would be 0. A modulo by zero never equals 0, so
			// no report would ever be made.
			if (incrementarACadaQuantosClientes == 0)
			{
				incrementarACadaQuantosClientes = 1;
			}

			// A double, so the ratio reported below is fractional and not truncated by integer
			// division.
			double clientesProcessados = 0;

			// Each total is zero when the database lacks that measure. The query treats a zero
			// total as a signal to skip summing that measure per row.
			var valorTotal = !virtualDatabase.PossuiValor ? decimal.Zero : virtualDatabase.VendasProduto.Sum(v => v.Valor);
			var rentabilidadeTotal = !virtualDatabase.PossuiRentabilidade ? decimal.Zero : virtualDatabase.VendasProduto.Sum(v => v.Rentabilidade);
			var quantidadeTotal = virtualDatabase.VendasProduto.Sum(v => v.Quantidade);
			var quilosTotal = virtualDatabase.PossuiQuilos ? virtualDatabase.VendasProduto.Sum(v => v.Quilos) : 0;
			var litrosTotal = virtualDatabase.PossuiLitros ? virtualDatabase.VendasProduto.Sum(v => v.Litros) : 0;
			var metrosTotal = virtualDatabase.PossuiMetros ? virtualDatabase.VendasProduto.Sum(v => v.Metros) : 0;
			var valor1Total = virtualDatabase.PossuiValor1 ? virtualDatabase.VendasProduto.Sum(v => v.Valor1) : decimal.Zero;
			var valor2Total = virtualDatabase.PossuiValor2 ? virtualDatabase.VendasProduto.Sum(v => v.Valor2) : decimal.Zero;
			var valor3Total = virtualDatabase.PossuiValor3 ? virtualDatabase.VendasProduto.Sum(v => v.Valor3) : decimal.Zero;
			var valor4Total = virtualDatabase.PossuiValor4 ? virtualDatabase.VendasProduto.Sum(v => v.Valor4) : decimal.Zero;
			var valor5Total = virtualDatabase.PossuiValor5 ? virtualDatabase.VendasProduto.Sum(v => v.Valor5) : decimal.Zero;
			// Counts every sale in the database, so PedidosPercentual is a share of all orders and
			// not only of the selected types.
			var pedidosTotal = virtualDatabase.Vendas.Count();

			// Built once with ToList because both the loss-chance call and the join below use it.
			var clientesTiposImport = clientesTipos.Where(tipo => tiposSelecionados.Contains(tipo.TipoAtividade))
				.ToList();

			// Receives only non-Inativo client IDs. The result is looked up by client ID when each
			// row is built.
			var chancesDePerdas = ChanceDePerdaServices.GetClientesChancePerda(clientesTiposImport
					.Where(x => x.TipoAtividade != eTipoAtividade.Inativo)
					.Select(x => x.ElementoID).ToArray(),
				virtualDatabase);

			// Returns true so it can run inside the object initializer as the value of Visivel.
			// The counter advances once per produced row, and clients without a row are not
			// counted. E.g. row 50 of 200 clients reports 25.
			bool AtualizarProgresso()
			{
				clientesProcessados++;
				if (clientesProcessados % incrementarACadaQuantosClientes == 0)
				{
					progresso?.Report(clientesProcessados / totalClientes * 100);
				}

				return true;
			}

			// These are inner joins. A client yields a row only if it has a selected type, a sale
			// with at least one item, a known city and state, and a matching representative on
			// each counted sale. A sale without a matching representative drops out. Rows are
			// ordered by oldest last-sale date first.
			return from cliente in virtualDatabase.Clientes
				join tipo in clientesTiposImport on cliente.ID equals tipo.ElementoID
				join venda in virtualDatabase.Vendas on cliente.ID equals venda.ClienteID
				join vendaProduto in virtualDatabase.VendasProduto on venda.ID equals vendaProduto.VendaID
				join cidade in virtualDatabase.Cidades on cliente.CidadeID equals cidade.ID
				join estado in virtualDatabase.Estados on cidade.EstadoID equals estado.ID
				join representante in virtualDatabase.Representantes on venda.RepresentanteID equals representante.ID
				group new { vendaProduto, venda, representante }
					by new
					{
						// The key holds every client and type field the row needs, so each
						// distinct combination yields its own row. A client listed under two
						// selected types yields two rows.
						ClienteID = cliente.ID,
						Cliente = cliente.Nome,
						Latitude = cliente.Latitude,
						Longitude = cliente.Longitude,
						CNPJ = ValraRen.VirtualDatabase.DataModel.Cliente.GetCnpjFormatado(cliente.CnpjTotal),
						cliente.Endereco,
						cliente.BairroLocalizado,
						Cidade = cidade.Nome,
						Estado = estado.Nome,
						cliente.CEP,
						cliente.Email,
						cliente.Telefone,
						cliente.Observacoes,
						Tipo = tipo.TipoAtividade,
						tipo.Status,
						tipo.PrimeiraVenda,
						tipo.PenultimaVenda,
						tipo.UltimaVenda
					}
				into g
				orderby g.Key.UltimaVenda
				let valor = valorTotal == decimal.Zero ? decimal.Zero : g.Sum(x => x.vendaProduto.Valor)
				let rentabilidade = rentabilidadeTotal == decimal.Zero ? decimal.Zero : g.Sum(x => x.vendaProduto.Rentabilidade)
				let quantidade = g.Sum(x => x.vendaProduto.Quantidade)
				let quilos = quilosTotal == 0 ? 0 : g.Sum(x => x.vendaProduto.Quilos)
				let litros = litrosTotal == 0 ? 0 : g.Sum(x => x.vendaProduto.Litros)
				let metros = metrosTotal == 0 ? 0 : g.Sum(x => x.vendaProduto.Metros)
				let valor1 = valor1Total == decimal.Zero ? decimal.Zero : g.Sum(x => x.vendaProduto.Valor1)
				let valor2 = valor2Total == decimal.Zero ? decimal.Zero : g.Sum(x => x.vendaProduto.Valor2)
				let valor3 = valor3Total == decimal.Zero ? decimal.Zero : g.Sum(x => x.vendaProduto.Valor3)
				let valor4 = valor4Total == decimal.Zero ? decimal.Zero : g.Sum(x => x.vendaProduto.Valor4)
				let valor5 = valor5Total == decimal.Zero ? decimal.Zero : g.Sum(x => x.vendaProduto.Valor5)
				let pedidos = g.Select(v => v.venda.ID).Distinct().Count()
				select new RelatorioAtividadeClienteList
				{
					// Several fields are filled from the whole group here. ValorUltimaVenda sums
					// items from all sales issued on the last-sale date, whether or not the value
					// flag is set. UltimoRepresentante takes the first such sale in group order,
					// or an empty string if there is none. Representantes is the sorted,
					// comma-joined list of distinct names. Quantidade, Valor and Rentabilidade
					// percentages are computed even when calculaColunasPercentuais is false, while
					// the other percentages are then 0. Valor is 0 when the database has no value
					// total, which also makes TicketMedio 0.
					Tipo = g.Key.Tipo,
					ClienteID = g.Key.ClienteID,
					Cliente = g.Key.Cliente,
					Latitude = g.Key.Latitude,
					Longitude = g.Key.Longitude,
					PrecisaoLocalizacao = PrecisaoLocalizacao.Cidade,
					CNPJ = g.Key.CNPJ,
					Endereco = g.Key.Endereco,
					Bairro = g.Key.BairroLocalizado,
					Cidade = g.Key.Cidade,
					Estado = g.Key.Estado,
					CEP = g.Key.CEP,
					Email = g.Key.Email,
					Telefone = g.Key.Telefone,
					Observacoes = g.Key.Observacoes,
					DataUltimaVenda = g.Key.UltimaVenda,
					DiasUltimaVenda = virtualDatabase.DataFinalSelecionada.Subtract(g.Key.UltimaVenda).Days,
					ValorUltimaVenda = g.Where(v => v.venda.Emissao == g.Key.UltimaVenda).Sum(v => v.vendaProduto.Valor),
					Quantidade = quantidade,
					QuantidadePercentual = quantidadeTotal != 0 ? (float)(quantidade / quantidadeTotal) : 0,
					ValorPercentual = valorTotal != decimal.Zero ? (float)(valor / valorTotal) : 0,
					Rentabilidade = rentabilidade,
					RentabilidadePercentual = rentabilidadeTotal != decimal.Zero ? (float)(rentabilidade / rentabilidadeTotal) : 0,
					Quilos = quilos,
					QuilosPercentual = calculaColunasPercentuais && quilosTotal != 0 ? (float)(quilos / quilosTotal) : 0,
					Litros = litros,
					LitrosPercentual = calculaColunasPercentuais && litrosTotal != 0 ? (float)(litros / litrosTotal) : 0,
					Metros = metros,
					MetrosPercentual = calculaColunasPercentuais && metrosTotal != 0 ? (float)(metros / metrosTotal) : 0,
					Valor1 = valor1,
					Valor1Percentual = calculaColunasPercentuais && valor1Total != decimal.Zero ? (float)(valor1 / valor1Total) : 0,
					Valor2 = valor2,
					Valor2Percentual = calculaColunasPercentuais && valor2Total != decimal.Zero ? (float)(valor2 / valor2Total) : 0,
					Valor3 = valor3,
					Valor3Percentual = calculaColunasPercentuais && valor3Total != decimal.Zero ? (float)(valor3 / valor3Total) : 0,
					Valor4 = valor4,
					Valor4Percentual = calculaColunasPercentuais && valor4Total != decimal.Zero ? (float)(valor4 / valor4Total) : 0,
					Valor5 = valor5,
					Valor5Percentual = calculaColunasPercentuais && valor5Total != decimal.Zero ? (float)(valor5 / valor5Total) : 0,
					DataPrimeiraVenda = g.Key.PrimeiraVenda,
					Status = g.Key.Status,
					ChancePerda =
					    chancesDePerdas.ContainsKey(g.Key.ClienteID)
						    ? chancesDePerdas[g.Key.ClienteID].Percentual
						    : null,
					Valor = valor,
					Representantes = string.Join(", ", g.Select(v => v.representante.Nome).Distinct()
						.OrderBy(r => r)),
					UltimoRepresentante = g.FirstOrDefault(v => v.venda.Emissao == g.Key.UltimaVenda)?.representante.Nome ?? "",
					Pedidos = pedidos,
					PedidosPercentual = calculaColunasPercentuais && pedidosTotal != 0 ? Convert.ToSingle(pedidos) / pedidosTotal : 0,
					Produtos = g.Select(v => v.vendaProduto.ProdutoID).Distinct().Count(),
					Margem = CalculadoraKPI.Margem(valor, rentabilidade),
					TicketMedio = valor / pedidos,
					Frequencia = Convert.ToInt32(CalculadoraKPI.FrequenciaCompraEmDias(
						g.Select(v => v.venda.Emissao).Distinct().Count(), g.Key.PrimeiraVenda, g.Key.UltimaVenda)),
					TempoDeVida = g.Key.PrimeiraVenda.DiasAte(g.Key.UltimaVenda),
					Visivel = AtualizarProgresso()
				};
		}
	}
}
