using System.Data;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model.Elemento;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.Historico.EvolucaoVendas;
using Cyreren.Helpers.Extensions;
using Cyreren.Helpers.Datas;
using ValraRen.VirtualDatabase.DataModel;
using Views.Modulos.AberturasEPerdas.TotalAberturas;
using Cliente = ValraRen.VirtualDatabase.DataModel.Cliente;

namespace ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes;
	public static class AberturaClientesServices
		{
			/// <summary>
			/// Returns one Periodo bucket per opening customer. For a period of 1–31 Jan, a
			/// customer whose first sale is on 10 Jan yields the bucket holding 10 Jan, while a
			/// customer who also bought on 20 Dec is removed by the exclusion list. Both bounds are
			/// inclusive, and ignorarFiltros selects the source sets for both the exclusion step
			/// and the first-sale step.
			/// </summary>
			private static IEnumerable<Periodo> GetAberturasDeClientePorPeriodo(eTipoSelecao tipoPeriodo, Database virtualDatabase, Periodo periodo, bool ignorarFiltros)
			{
				ArgumentNullException.ThrowIfNull(virtualDatabase, nameof(virtualDatabase));

				// Todos os clientes que não podem ser abertura clientes, porque já tiveram vendas em períodos anteriores.
				var clientesAbertosEmPeriodosAnteriores = GetClientesAbertosEmPeriodosAnteriores(virtualDatabase, periodo.Inicial, ignorarFiltros);

				// Todos os clientes que nunca comprou nenhum produto antes do período selecionado
				var clientesIDs = (!ignorarFiltros ? virtualDatabase.Clientes : virtualDatabase.TodosClientes)
					.Where(cliente => !clientesAbertosEmPeriodosAnteriores.Contains(cliente.ID))
					.Select(cliente => cliente.ID)
					.ToList();

				// Pega o primeiro orçamento de cada cliente em clienteIDs
				return GetClientePrimeiraVenda(virtualDatabase, clientesIDs, ignorarFiltros)
					.Where(x => x.primeiraVenda.Emissao >= periodo.Inicial && x.primeiraVenda.Emissao <= periodo.Final)
					.Select(x => x.primeiraVenda.Emissao.GetPeriodo(tipoPeriodo, virtualDatabase));
			}

			/// <summary>
			/// Pairs each customer's first-sale bucket with the entities the element links to that
			/// customer. No date window is applied here, so any first sale in Vendas counts, and
			/// each matching row of elementoClientes produces one tuple.
			/// </summary>
			private static IEnumerable<(Entidade entidade, Periodo periodo)> GetAberturasDeClientePorPeriodoEEntidade(IElementoFiltro elemento, eTipoSelecao tipoPeriodo, Database virtualDatabase)
			{
				ArgumentNullExceptionExtensions.ThrowIfNull(new object[] { elemento, virtualDatabase });

				// Todos os clientes que não podem ser abertura clientes, porque já tiveram vendas em períodos anteriores.
				var clientesAbertosEmPeriodosAnteriores = GetClientesAbertosEmPeriodosAnteriores(virtualDatabase);

				// Deferred query: it is enumerated once to build clientesID and again in the join
				// below, so the grouping runs twice.
				var primeirasVendas = GetClientePrimeiraVenda(virtualDatabase)
												 .Where(x => !clientesAbertosEmPeriodosAnteriores
					 .Contains(x.cliente.ID));

				// Holds the first-sale Venda records of the remaining customers, not IDs;
				// GetQueryClientes receives them together with the sale items.
				var clientesID = primeirasVendas
												 .Select(x => x.primeiraVenda)
												 .ToList();

				// Keeps only the sale items whose VendaID matches a sale in Vendas, so items of
				// sales outside that set never reach the element.
				var vendasProdutos = virtualDatabase.VendasProduto
						.Join(virtualDatabase.Vendas, vendaProduto => vendaProduto.VendaID, venda =>
							venda.ID, (vendaProduto, venda) => vendaProduto)
						.ToList();

				var elementoClientes = elemento.GetQueryClientes(clientesID, vendasProdutos);

				var query = from clienteAbertura in primeirasVendas
							join clienteElemento in elementoClientes on clienteAbertura.cliente.ID equals clienteElemento.cliente.ID
							select new ValueTuple<Entidade, Periodo>(clienteElemento.entidade, clienteAbertura.primeiraVenda.Emissao.GetPeriodo(tipoPeriodo, virtualDatabase));

				return query;
			}

			/// <summary>
			/// Lazily yields each customer with its earliest sale in Vendas, skipping IDs that have
			/// a VendasForaPeriodo sale before DataInicialSelecionada. Customers with no sale in
			/// Vendas do not appear.
			/// </summary>
			public static IEnumerable<(Cliente cliente, Venda primeiraVenda)> GetPrimeiraVendaDeClientes(Database virtualDatabase)
			{
				ArgumentNullException.ThrowIfNull(virtualDatabase, nameof(virtualDatabase));

				// Todos os clientes que não podem ser abertura clientes, porque já tiveram vendas em períodos anteriores.
				var clientesAbertosEmPeriodosAnteriores = GetClientesAbertosEmPeriodosAnteriores(virtualDatabase);

				// Pega o primeiro orçamento de cada cliente em clienteIDs
				return GetClientePrimeiraVenda(virtualDatabase)
					.Where(x => !clientesAbertosEmPeriodosAnteriores
						.Contains(x.cliente.ID));
			}

			/// <summary>
			/// Counts, per entity, the distinct first sales inside periodoAAnalisar (inclusive). A
			/// first sale with three items of entity A yields three joined rows but counts once
			/// because of DistinctBy on the sale ID. Entities whose matched first sales all lie
			/// outside the window still appear with a count of 0, since the date filter runs after
			/// grouping.
			/// </summary>
			public static async Task<IEnumerable<(Entidade entidade, int totalClientesAbertos)>> GetTotalAbertoPorEntidade(IElementoFiltro elemento, Database virtualDatabase, Periodo periodoAAnalisar)
			{
				var elementoVendasProdutos = elemento.GetQueryVendasProdutos();

				var vendasClientes = GetPrimeiraEUltimaVendaDeClientes(virtualDatabase);

				// The task only builds the query and does not enumerate it, so the joins run on
				// whichever thread later enumerates the result.
				return await Task.Run(() =>
				{
					var query = from vendasCliente in vendasClientes
								join elementoVendaProduto in elementoVendasProdutos on vendasCliente.primeiraVenda.ID equals elementoVendaProduto.vendaProduto.VendaID
								join vendaProduto in virtualDatabase.VendasProduto on elementoVendaProduto.vendaProduto.ID equals
									vendaProduto.ID
								group vendasCliente by elementoVendaProduto.entidade
								into g
								select (g.Key, g.Where(x => x.primeiraVenda.Emissao >= periodoAAnalisar.Inicial &&
															x.primeiraVenda.Emissao <= periodoAAnalisar.Final)
												.DistinctBy(x => x.primeiraVenda.ID)
												.Count());

					return query;
				});

			}

			/// <summary>
			/// Uses the same joins as GetTotalAbertoPorEntidade, but over first sales from Vendas,
			/// and returns each entity's in-window customers with their first-sale date, one entry
			/// per customer ID. ToDictionary runs inside the task, so the work happens there, and
			/// entities with no in-window customer map to an empty list.
			/// </summary>
			public static async Task<Dictionary<Entidade, List<(Cliente, DateOnly)>>> GetClientesAbertosPorElemento(IElementoFiltro elemento, Database virtualDatabase, Periodo periodoAnalisado)
			{
				var elementoVendasProdutos = elemento.GetQueryVendasProdutos();

				var vendasClientes = GetPrimeiraVendaDeClientes(virtualDatabase);

				return await Task.Run(() =>
				{
					var clientesPorElemento = (from vendasCliente in vendasClientes
										   join elementoVendaProduto in elementoVendasProdutos on
											   vendasCliente.primeiraVenda.ID equals elementoVendaProduto.vendaProduto.VendaID
										   join vendaProduto in virtualDatabase.VendasProduto on elementoVendaProduto.vendaProduto.ID equals
											   vendaProduto.ID
						group vendasCliente by elementoVendaProduto.entidade
						into g
						select new
						{
							Elemento = g.Key,
							Clientes = g.Where(x => x.primeiraVenda.Emissao >= periodoAnalisado.Inicial && x.primeiraVenda.Emissao <= periodoAnalisado.Final)
								.Select(x => new ValueTuple<Cliente, DateOnly>(x.cliente, x.primeiraVenda.Emissao)).DistinctBy(x => x.Item1.ID).ToList(),
						}).ToDictionary(x => x.Elemento, x => x.Clientes);

					return clientesPorElemento;
				});
			}


			/// <summary>
			/// The customers whose first purchase falls in the period, with their first and last sale,
			/// per entity of that first purchase (TotalAberturasView). Entities with none are left out.
			/// </summary>
			public static Dictionary<Entidade, ClientePrimeiraUltimaVenda[]> GetClientesAbertosPorEntidade(IElementoFiltro elemento, Database virtualDatabase, Periodo periodo) =>
				(from cliente in GetPrimeiraEUltimaVendaDeClientes(virtualDatabase)
				 where cliente.primeiraVenda.Emissao >= periodo.Inicial && cliente.primeiraVenda.Emissao <= periodo.Final
				 join elementoVendaProduto in elemento.GetQueryVendasProdutos() on cliente.primeiraVenda.ID equals elementoVendaProduto.vendaProduto.VendaID
				 group cliente by elementoVendaProduto.entidade)
				.ToDictionary(g => g.Key, g => g.DistinctBy(x => x.cliente.ID)
					.Select(x => new ClientePrimeiraUltimaVenda { Cliente = x.cliente, PrimeiraVenda = x.primeiraVenda, UltimaVenda = x.ultimaVenda })
					.ToArray());

			/// <summary>
			/// Like GetPrimeiraVendaDeClientes, but the first and last sales come from
			/// VendasForaPeriodo, so they can lie outside the selected range and callers filter by
			/// date themselves.
			/// </summary>
			public static IEnumerable<(Cliente cliente, Venda primeiraVenda, Venda ultimaVenda)> GetPrimeiraEUltimaVendaDeClientes(Database virtualDatabase)
			{
				ArgumentNullException.ThrowIfNull(virtualDatabase, nameof(virtualDatabase));

				// Todos os clientes que não podem ser abertura clientes, porque já tiveram vendas em períodos anteriores.
				var clientesAbertosEmPeriodosAnteriores = GetClientesAbertosEmPeriodosAnteriores(virtualDatabase);

				// Pega o primeiro orçamento de cada cliente em clienteIDs
				return GetClientePrimeiraEUltimaVenda(virtualDatabase)
					.Where(x => !clientesAbertosEmPeriodosAnteriores
						.Contains(x.cliente.ID));
			}

			#region PrivateMethods

			/// <summary>
			/// A sale dated exactly on DataInicialSelecionada does not exclude its customer; only
			/// strictly earlier sales do.
			/// </summary>
			private static int[] GetClientesAbertosEmPeriodosAnteriores(Database virtualDatabase)
			{
				return virtualDatabase.VendasForaPeriodo
					.Where(venda => venda.Emissao < virtualDatabase.DataInicialSelecionada)
					.Select(venda => venda.ClienteID).Distinct().ToArray();
			}

			/// <summary>
			/// Applies the same rule with an explicit cutoff; ignorarFiltros reads TodasVendas
			/// instead of VendasForaPeriodo.
			/// </summary>
			private static int[] GetClientesAbertosEmPeriodosAnteriores(Database virtualDatabase, DateOnly dataInicial,
				bool ignorarFiltros)
			{
				return (!ignorarFiltros ? virtualDatabase.VendasForaPeriodo : virtualDatabase.TodasVendas)
					.Where(venda => venda.Emissao < dataInicial).Select(venda => venda.ClienteID).Distinct().ToArray();
			}

			/// <summary>
			/// The inner join drops customers without sales. After grouping by customer, the
			/// minimum Emissao is found and First returns the earliest-listed sale on that date, so
			/// a tie between two same-day sales is settled by their order in Vendas.
			/// </summary>
			private static IEnumerable<(Cliente cliente, Venda primeiraVenda)>
				GetClientePrimeiraVenda(Database virtualDatabase)
			{
				if (virtualDatabase == null)
				{
					throw new ArgumentNullException(nameof(virtualDatabase));
				}

				var query =
					from cliente in virtualDatabase.Clientes
					join venda in virtualDatabase.Vendas on cliente.ID equals venda.ClienteID
					select new
					{
						cliente,
						venda
					}
					into a
					group a.venda by a.cliente
					into g
					select new
					{
						g,
						dataPrimeiraVenda = g.Min(x => x.Emissao)
					}
					into a
					select (
						a.g.Key, a.g.First(x =>
							x.Emissao
								.Equals(a.dataPrimeiraVenda)));

				return query;
			}

			/// <summary>
			/// IDs in clientesIDs that are absent from the chosen customer set, or that have no
			/// sale in the chosen sales set, produce nothing. Ties on the first date resolve to the
			/// first matching sale, as in the other overload.
			/// </summary>
			private static IEnumerable<(Cliente cliente, Venda primeiraVenda)> GetClientePrimeiraVenda(
				Database virtualDatabase, List<int> clientesIDs, bool ignorarFiltros)
			{
				if (virtualDatabase == null)
				{
					throw new ArgumentNullException(nameof(virtualDatabase));
				}

				var clientes = !ignorarFiltros ? virtualDatabase.Clientes : virtualDatabase.TodosClientes;
				var vendas = !ignorarFiltros ? virtualDatabase.Vendas : virtualDatabase.TodasVendas;

				var query =
					from clienteID in clientesIDs
					join clienteAux in clientes on clienteID equals clienteAux.ID
					join venda in vendas on clienteAux.ID equals venda.ClienteID
					group venda by clienteAux
					into g
					select new
					{
						g,
						dataPrimeiraVenda = g.Min(x => x.Emissao)
					}
					into a
					select (
						a.g.Key, a.g.First(x =>
							x.Emissao.Equals(a.dataPrimeiraVenda)));

				return query;
			}

			/// <summary>
			/// Both First calls search the same group, so a customer with a single sale gets that
			/// sale as both first and last. The first call matches the minimum date and the second
			/// the maximum, each taking the earliest-listed sale on that date.
			/// </summary>
			private static IEnumerable<(Cliente cliente, Venda primeiraVenda, Venda ultimaVenda)>
				GetClientePrimeiraEUltimaVenda(Database virtualDatabase)
			{
				if (virtualDatabase == null)
				{
					throw new ArgumentNullException(nameof(virtualDatabase));
				}

				var query =
					from cliente in virtualDatabase.Clientes
					join venda in virtualDatabase.VendasForaPeriodo on cliente.ID equals venda.ClienteID
					select new
					{
						cliente,
						venda
					}
					into a
					group a.venda by a.cliente
					into g
					select new
					{
						g,
						dataPrimeiraVenda = g.Min(x => x.Emissao)
					}
					into a
					select new
					{
						g = a,
						dataUltimaVenda = a.g.Max(x => x.Emissao)
					}
					into a
					select (
						a.g.g
							.Key, a.g.g.First(x =>
							x.Emissao
								.Equals(a.g.dataPrimeiraVenda)), a.g.g.First(x =>
							x.Emissao
								.Equals(a.dataUltimaVenda)));

				return query;
			}

			#endregion

			#region Novos métodos

			/// <summary>
			/// The Dia granularity only affects bucketing, not the count, which equals the number
			/// of customers whose first sale lies in periodo.
			/// </summary>
			public static int GetTotalAberto(Database database, Periodo periodo, bool ignorarFiltros)
			{
				var aberturasClientes = GetAberturasDeClientePorPeriodo(eTipoSelecao.Dia, database, periodo, ignorarFiltros);
				return aberturasClientes.Count();
			}
			/// <summary>
			/// As an iterator, this method runs its null check only when enumeration starts. Days
			/// with no opening carry the running total forward: one opening on day 2 and two on day
			/// 4 over days 1–5 yield 0, 1, 1, 3, 3.
			/// </summary>
			public static IEnumerable<(DateOnly data, int aberturasAcumuladas)> GetEvolucaoAberturasAcumuladoPorDia(Database virtualDatabase, Periodo periodo, bool ignorarFiltros)
			{
				ArgumentNullException.ThrowIfNull(virtualDatabase, nameof(virtualDatabase));

				var aberturasClientes = GetAberturasDeClientePorPeriodo(eTipoSelecao.Dia, virtualDatabase, periodo, ignorarFiltros);

				// Keyed by each bucket's Inicial so the loop below can look up counts by date.
				var aberturasPorData = aberturasClientes.GroupBy(x => x).ToDictionary(x => x.Key.Inicial, y => y.Count());

				// Distinct keeps a repeated day in the range from having its count added twice.
				var todosOsPeriodos = periodo.Inicial.RangeDias(periodo.Final).Distinct().ToArray();

				var acumulado = 0;
				for (var i = 0; i < todosOsPeriodos.Length; i++)
				{
					var data = todosOsPeriodos[i];
					var aberturasNoPeriodo = aberturasPorData.ContainsKey(data) ? aberturasPorData[data] : 0;

					acumulado += aberturasNoPeriodo;
					yield return (data, acumulado);
				}
			}

			/// <summary>
			/// Uses the filtered customers and sales, with ignorarFiltros set to false.
			/// </summary>
			public static IEnumerable<(DateOnly data, int aberturasAcumuladas)> GetEvolucaoAberturasAcumuladoPorDia(
				Database virtualDatabase, Periodo periodo) =>
				GetEvolucaoAberturasAcumuladoPorDia(virtualDatabase, periodo, false);

			/// <summary>
			/// Counts tuples per (entity, bucket) pair. Grouping by an anonymous type compares both
			/// members, so the same bucket under two entities gives two results.
			/// </summary>
			public static IEnumerable<EntidadePeriodoAberturas> GetHistoricoDeAberturasPorElemento(IElementoFiltro elemento, Database virtualDatabase, eTipoSelecao tipoSelecaoPeriodo)
			{
				ArgumentNullExceptionExtensions.ThrowIfNull(new object[] { elemento, virtualDatabase });

				var aberturasPorPeriodo =
					from periodoAbertura in GetAberturasDeClientePorPeriodoEEntidade(elemento, tipoSelecaoPeriodo, virtualDatabase)
					group periodoAbertura.periodo by new { periodoAbertura.entidade, periodoAbertura.periodo } into g
					select new EntidadePeriodoAberturas(g.Key.entidade, g.Key.periodo, g.Count());

				return aberturasPorPeriodo;
			}

			#endregion Novos métodos
		}
