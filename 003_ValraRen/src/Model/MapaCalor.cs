using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas;

namespace ValraRen.Model
{
	public class MapaCalor : ILocalizavel
	{
		public string Estado { get; set; }
		public string Latitude { get; set; }
		public string Longitude { get; set; }
		public object Valor { get; set; }
		public IEnumerable<MapaCalorCliente> Clientes { get; set; }

		/// <summary>
		/// Each joined row is one sale item, so a customer with two sales of three items each adds
		/// six values to its state's total.
		/// </summary>
		public static async Task<IEnumerable<MapaCalor>> ListaAsync(Database database, eTipoSelecao tipoMapa)
		{
			return await Task.Run(() =>
			{
				return (from cliente in database.Clientes
						join venda in database.Vendas on cliente.ID equals venda.ClienteID
						join vendaProduto in database.VendasProduto on venda.ID equals vendaProduto.VendaID
						join cidade in database.Cidades on cliente.CidadeID equals cidade.ID
						join estado in database.Estados on cidade.EstadoID equals estado.ID
						group new { vendaProduto, venda, cliente } by estado.Nome into g
						select new
						{
							g,
							coordenadas = LocalizacaoEstado.GetLocalizacaoEstado(g.Key)
						}).Select(a =>
							new MapaCalor()
							{
								Estado = a.g.Key,
								Latitude = a.coordenadas?.Latitude ?? "0",//volta 0
								Longitude = a.coordenadas?.Longitude ?? "0",//volta 0
								Valor = a.g.Sum(v => Convert.ToDecimal(SelecaoHelpers.GetValor(tipoMapa, v.vendaProduto))),
								Clientes = (from c in a.g
										   group c by c.cliente into g
										   select new MapaCalorCliente()
										   {
											   // Grouping by the customer object merges all of that
											   // customer's rows within the state into one point.
											   Latitude = g.Key.Latitude,
											   Longitude = g.Key.Longitude,
											   Valor = g.Sum(x => Convert.ToDecimal(SelecaoHelpers.GetValor(tipoMapa, x.vendaProduto))),
											   Nome = g.Key.Nome,
										   }).Where(cliente => cliente.Latitude != "0" && !string.IsNullOrEmpty(cliente.Latitude))
							});
			});
		}

		/// <summary>
		/// Keeps only sales whose Emissao equals the given date and does not filter out customers
		/// without coordinates.
		/// </summary>
		public static async Task<IEnumerable<MapaCalor>> ListaAsync(Database database, DateOnly data)
		{
			return await Task.Run(() =>
			{
				return (from cliente in database.TodosClientes
						join venda in database.TodasVendas on cliente.ID equals venda.ClienteID
						join vendaProduto in database.TodasVendasProduto on venda.ID equals vendaProduto.VendaID
						join cidade in database.TodasCidades on cliente.CidadeID equals cidade.ID
						join estado in database.TodosEstados on cidade.EstadoID equals estado.ID
						where venda.Emissao == data
						group new { vendaProduto, venda, cliente } by estado.Nome into g
						select new
						{
							g,
							coordenadas = LocalizacaoEstado.GetLocalizacaoEstado(g.Key)
						}).Select(a =>
							new MapaCalor()
							{
								Estado = a.g.Key,
								Latitude = a.coordenadas?.Latitude ?? "0",
								Longitude = a.coordenadas?.Longitude ?? "0",
								Valor = a.g.Sum(v => v.vendaProduto.Valor),
								Clientes = from c in a.g
										   group c by c.cliente into g
										   select new MapaCalorCliente()
										   {
											   Latitude = g.Key.Latitude,
											   Longitude = g.Key.Longitude,
											   Valor = g.Sum(x => x.vendaProduto.Valor),
											   Nome = g.Key.Nome,
										   }
							});
			});
		}

	}
}
