/*
 * Groups customers into ClienteFilial entities by CnpjInicio, keeping only customers that have
 * matching sales, and counts the distinct CnpjInicio values behind each entity. The
 * GetTotalPorEntidade overloads ask another IElementoFiltro for its entity-to-customers map and
 * reduce each entry to that count, boxed as object. Overloads without todasAsVendas pass false.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class ClienteAgrupado : IElemento, IElementoFiltro
{
	/// <summary>
	/// todasAsVendas picks the full customer and sale sets instead of the ForaPeriodo ones, and the
	/// date range is inclusive at both ends. Each group's name comes from its first customer.
	/// Example: customers 1 and 2 share CnpjInicio X, and 1 has two sales in range. That gives one
	/// entity X with two children and a count of 2, while its Clientes sequence holds 1, 1, 2.
	/// </summary>
	public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
	{
		var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;
		var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

		// The join yields one row per sale, so a customer with several sales in range appears
		// several times in its group; Distinct keeps each branch once in the ClienteFilial child
		// list and count.
		return clientes
			 .Join(vendas, cliente => cliente.ID, venda => venda.ClienteID, (cliente, venda) => new { cliente, venda })
			 .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
			 .GroupBy(a => a.cliente.CnpjInicio, a => a.cliente)
			 .Select(g => new { g, primeiroCliente = g.First() })
			 .Select(a => new { a, clientesFilhos = a.g.Select(clienteFilho => (clienteId: clienteFilho.ID, clienteNome: clienteFilho.Nome)).Distinct().ToArray() })
			 .Select(a => new { ClienteFilial = new ClienteFilial(a.clientesFilhos, a.a.primeiroCliente.Nome, a.a.g.Key, a.clientesFilhos.Count()), Clientes = a.a.g.Select(x => x) })
			 .ToDictionary(x => (Entidade)x.ClienteFilial, x => x.Clientes);
	}

	public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) =>
		 _virtualDatabase.TodosClientes
		 .Join(vendas, cliente => cliente.ID, venda => venda.ClienteID, (cliente, venda) => new { cliente, venda })
		 .GroupBy(a => a.cliente.CnpjInicio, a => a.cliente)
		 .Select(g => new { g, primeiroCliente = g.First() })
		 .Select(a => new { a, clientesFilhos = a.g.Select(clienteFilho => (clienteId: clienteFilho.ID, clienteNome: clienteFilho.Nome)).Distinct().ToArray() })
		 .Select(a => new { ClienteFilial = new ClienteFilial(a.clientesFilhos, a.a.primeiroCliente.Nome, a.a.g.Key, a.clientesFilhos.Count()), Clientes = a.a.g.Select(x => x) })
		 .ToDictionary(x => (Entidade)x.ClienteFilial, x => x.Clientes);

	/// <summary>
	/// Uses the ForaPeriodo customer and sale sets.
	/// </summary>
	public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento) => GetTotalPorEntidade(elemento, false);

	/// <summary>
	/// Distinct on CnpjInicio makes repeated join rows for one customer count once. For entities
	/// built by this class, every customer in a group shares the key, so each value is 1.
	/// </summary>
	public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas) =>
		 elemento.GetClientesPorEntidade(todasAsVendas)
		 .Select(x => new
		 {
			 Elemento = x.Key,
			 ClientesAgrupados = x.Value.Select(cliente => cliente.CnpjInicio).Distinct().Count()
		 })
		 .ToDictionary(x => x.Elemento, x => (object)x.ClientesAgrupados);

	public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal) =>
		GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);

	/// <summary>
	/// The range and todasAsVendas are passed through unchanged to the other element, and its map
	/// is reduced the same way.
	/// </summary>
	public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) =>
		 elemento.GetClientesPorEntidade(dataInicial, dataFinal, todasAsVendas)
		 .Select(x => new
		 {
			 Elemento = x.Key,
			 ClientesAgrupados = x.Value.Select(cliente => cliente.CnpjInicio).Distinct().Count()
		 })
		 .ToDictionary(x => x.Elemento, x => (object)x.ClientesAgrupados);

	/// <summary>
	/// Counts over the caller's sales rather than a stored set.
	/// </summary>
	public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) =>
		 elemento.GetClientesPorEntidade(vendas, vendasProdutos)
		 .Select(x => new
		 {
			 Elemento = x.Key,
			 ClientesAgrupados = x.Value.Select(cliente => cliente.CnpjInicio).Distinct().Count()
		 })
		 .ToDictionary(x => x.Elemento, x => (object)x.ClientesAgrupados);

	/// <summary>
	/// Passes false, the same default the other overloads use.
	/// </summary>
	public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos() => GetQueryVendasProdutos(false);
}
