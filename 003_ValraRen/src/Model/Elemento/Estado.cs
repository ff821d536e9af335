using ValraRen.Views.Controls.PopupSelecao;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using ValraRen.Helpers;
using ValraRen.Views.Controls;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services.Model;
using EstadoEntidade = ValraRen.VirtualDatabase.DataModel.Estado;

namespace ValraRen.Model.Elemento;

public partial class Estado(Database virtualDatabase) : IElemento, IElementoFiltro
{
	/// <summary>
	/// Every query and name lookup reads from this database. When it is null, the name properties
	/// return an empty string.
	/// </summary>
	private readonly Database _virtualDatabase = virtualDatabase;

	/// <summary>
	/// TipoBanco always has a value here, so only the null-database check can produce the empty
	/// string.
	/// </summary>
	public string NomeSingular => TipoBanco.HasValue && _virtualDatabase is not null ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : "";

	public string NomePlural => TipoBanco.HasValue && _virtualDatabase is not null ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : "";

	/// <summary>
	/// FindResource throws if the resource key is missing from the current application's resources,
	/// and it needs Application.Current to be set.
	/// </summary>
	public ImageSource Icone => (ImageSource)System.Windows.Application.Current.FindResource("IconeEstados");

	public SolidColorBrush Cor => (SolidColorBrush)System.Windows.Application.Current.FindResource("CorIconeEstados");

	public bool PermiteHistorico => true;

	public bool PermiteFiltroDados => true;

	public Cyreren.Services.Model.eTipo? TipoBanco => Cyreren.Services.Model.eTipo.Estado;

	public eTipoSelecao TipoElemento => eTipoSelecao.Estado;

	/// <summary>
	/// The format uses the current culture. For example, 1234.6 becomes "1,235" under en-US, while
	/// the average format gives "1,234.60".
	/// </summary>
	public Func<double, string> FormatoTotal => (double valor) => $"{valor:N0}";

	public Func<double, string> FormatoMedia => (double valor) => $"{valor:N2}";

	/// <summary>
	/// The totals this element reports are counts of distinct states, which are whole numbers.
	/// </summary>
	public Type Type => typeof(int);

	public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;

	public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDeCliente;

	public bool PossuiAcesso => true;

	public bool RankingInvertido => false;

	public string Descricao => "Estado em que ocorre a venda";

	/// <summary>
	/// The abbreviation reuses the plural type name, so it is empty whenever NomePlural is.
	/// </summary>
	public string Sigla => NomePlural;

	public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
	{
		if (!todasAsVendas)
		{
			return _virtualDatabase.Estados;
		}
		return _virtualDatabase.TodosEstados;
	}

	/// <summary>
	/// Counts the entities in Estados, whether or not they have any sales.
	/// </summary>
	public double GetTotal()
	{
		return _virtualDatabase.Estados.Count();
	}

	public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
	{
		return GetTotal(dataInicial, dataFinal, todasAsVendas: false);
	}

	/// <summary>
	/// Counts distinct states that had at least one sale between dataInicial and dataFinal, with
	/// both ends included. The joins are inner joins, so a sale whose client has no matching city,
	/// or a client with no sales, contributes nothing. For example, three sales in two cities of
	/// one state and one sale in another state give 2.
	/// </summary>
	public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
	{
		// With todasAsVendas false, cities, clients and sales all come from the ForaPeriodo
		// collections, not the plain ones.
		IEnumerable<VirtualDatabase.DataModel.Cidade> cidades = (!todasAsVendas) ? _virtualDatabase.CidadesForaPeriodo : _virtualDatabase.TodasCidades;
		IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = (!todasAsVendas) ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;
		IEnumerable<(VirtualDatabase.DataModel.Cidade cidade, VirtualDatabase.DataModel.Cliente cliente)> cidadesClientes = cidades.Join(clientes, (VirtualDatabase.DataModel.Cidade cidade) => cidade.ID, (VirtualDatabase.DataModel.Cliente cliente) => cliente.CidadeID, (VirtualDatabase.DataModel.Cidade cidade, VirtualDatabase.DataModel.Cliente cliente) => (cidade, cliente));
		IEnumerable<Venda> vendas = (!todasAsVendas) ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;
		return cidadesClientes.Join(vendas, ((VirtualDatabase.DataModel.Cidade cidade, VirtualDatabase.DataModel.Cliente cliente) result) => result.cliente.ID, (Venda venda) => venda.ClienteID, ((VirtualDatabase.DataModel.Cidade cidade, VirtualDatabase.DataModel.Cliente cliente) left, Venda venda) => new
		{
			left.cidade,
			left.cliente,
			venda
		}).Where(data => data.venda.Emissao >= dataInicial && data.venda.Emissao <= dataFinal).Select(data => data.cidade.EstadoID)
			.Distinct()
			.Count();
	}

	/// <summary>
	/// Counts distinct states reached by the given sales, going from each sale to its client and
	/// then to that client's city. The date is not filtered here, since the caller's list already
	/// defines the set.
	/// </summary>
	public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
	{
		return _virtualDatabase.ClientesForaPeriodo.Join(vendas, (VirtualDatabase.DataModel.Cliente cliente) => cliente.ID, (Venda venda) => venda.ClienteID, (VirtualDatabase.DataModel.Cliente cliente, Venda venda) => new
		{
			cliente,
			venda
		}).Join(_virtualDatabase.CidadesForaPeriodo, result => result.cliente.CidadeID, (VirtualDatabase.DataModel.Cidade cidade) => cidade.ID, (result, cidade) => cidade.EstadoID)
			.Distinct()
			.Count();
	}

	public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
	{
		return GetVendasProdutosPorEntidade(todasAsVendas: false);
	}

	/// <summary>
	/// Maps each state to the sale-product rows of its sales through four inner joins. A state
	/// whose cities, clients or sales lead to no sale-product row is absent from the result, not
	/// present with an empty sequence.
	/// </summary>
	public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
	{
		IEnumerable<EstadoEntidade> estados = (!todasAsVendas) ? _virtualDatabase.Estados : _virtualDatabase.TodosEstados;
		IEnumerable<VirtualDatabase.DataModel.Cidade> cidades = (!todasAsVendas) ? _virtualDatabase.Cidades : _virtualDatabase.TodasCidades;
		IEnumerable<(EstadoEntidade estado, VirtualDatabase.DataModel.Cidade cidade)> estadosCidades = estados.Join(cidades, (EstadoEntidade estado) => estado.ID, (VirtualDatabase.DataModel.Cidade cidade) => cidade.EstadoID, (EstadoEntidade estado, VirtualDatabase.DataModel.Cidade cidade) => (estado, cidade));
		IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = (!todasAsVendas) ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;
		IEnumerable<(EstadoEntidade estado, VirtualDatabase.DataModel.Cidade cidade, VirtualDatabase.DataModel.Cliente cliente)> estadosCidadesClientes = estadosCidades.Join(clientes, ((EstadoEntidade estado, VirtualDatabase.DataModel.Cidade cidade) result) => result.cidade.ID, (VirtualDatabase.DataModel.Cliente cliente) => cliente.CidadeID, ((EstadoEntidade estado, VirtualDatabase.DataModel.Cidade cidade) result, VirtualDatabase.DataModel.Cliente cliente) => (result.estado, result.cidade, cliente));
		IEnumerable<Venda> vendas = (!todasAsVendas) ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas;
		IEnumerable<(EstadoEntidade estado, VirtualDatabase.DataModel.Cidade cidade, VirtualDatabase.DataModel.Cliente cliente, Venda venda)> estadosCidadesClientesVendas = estadosCidadesClientes.Join(vendas, result => result.cliente.ID, (Venda venda) => venda.ClienteID, (result, venda) => (result.estado, result.cidade, result.cliente, venda));
		IEnumerable<VendaProduto> vendasProduto = (!todasAsVendas) ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;
		return estadosCidadesClientesVendas.Join(vendasProduto, result => result.venda.ID, (VendaProduto vendaProduto) => vendaProduto.VendaID, (result, vendaProduto) => new
		{
			result,
			vendaProduto
		}).GroupBy(result => result.result.estado, result => result.vendaProduto).Select(g => new
		{
			Estado = g.Key,
			VendasProdutos = g.Select((VendaProduto x) => x)
		})
			.ToDictionary(x => (Entidade)x.Estado, x => x.VendasProdutos);
	}

	/// <summary>
	/// Delegates to the three-argument overload with todasAsVendas set to false, in the same way as
	/// the parameterless overload above.
	/// </summary>
	public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
	{
		return GetVendasProdutosPorEntidade(dataInicial, dataFinal, todasAsVendas: false);
	}
}
