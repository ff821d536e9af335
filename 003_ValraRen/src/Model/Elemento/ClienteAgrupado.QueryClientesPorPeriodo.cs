/*
 * Groups clients by their CnpjInicio value, treating all clients that share it as one entity
 * formed from their sales. The GetQueryClientes overloads join clients to sales and build one
 * ClienteFilial per CnpjInicio, holding each distinct child's ID and name. They then join each
 * group back to the client list, pairing the group with every client that shares its CnpjInicio.
 * The GetTotalPorPeriodo overloads count, for each period returned by the caller's getPeriodo
 * function, how many distinct CnpjInicio values had sales.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class ClienteAgrupado : IElemento, IElementoFiltro
{

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;
        var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

        // The join yields one row per sale, so each group holds a branch once per sale; the child
        // array keeps each branch only once.
        var clientesFornecedores = (from cliente in clientes join venda in vendas on cliente.ID equals venda.ClienteID select new { cliente, venda })
            .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
            .GroupBy(a => a.cliente.CnpjInicio, a => a.cliente)
            .Select(g => new { g, primeiroCliente = g.First() })
            .Select(a => new { a, clientesFilhos = a.g.DistinctBy(x => x.ID).ToArray() })
            .Select(a => new ClienteFilial([.. a.clientesFilhos.Select(x => (x.ID, x.Nome))], a.a.primeiroCliente.Nome, a.a.g.Key, a.clientesFilhos.Count()));

        // The join-back uses the full client set, not only clients with sales in the range, so a
        // client with no sale between the dates still appears under its group. For example, if A
        // and B have sales and C has none, and all three share one CnpjInicio, the result has
        // three rows carrying the same ClienteFilial.
        var clientesFiliais = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;

        // The query is deferred, so the joins and grouping run again on each enumeration.
        return from clienteAgrupado in clientesFornecedores
               join cliente in clientesFiliais
               on clienteAgrupado.CnpjInicio equals cliente.CnpjInicio
               select ((Entidade)clienteAgrupado, cliente);
    }

    /// <summary>
    /// This overload builds the same grouping over caller-supplied sales, with no date filter, and
    /// always joins against ClientesForaPeriodo.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        var clientesFornecedores = (from cliente in _virtualDatabase.ClientesForaPeriodo join venda in vendas on cliente.ID equals venda.ClienteID select new { cliente, venda })
            .GroupBy(a => a.cliente.CnpjInicio, a => a.cliente)
            .Select(g => new { g, primeiroCliente = g.First() })
            .Select(a => new { a, clientesFilhos = a.g.DistinctBy(x => x.ID).ToArray() })
            .Select(a => new ClienteFilial([.. a.clientesFilhos.Select(x => (x.ID, x.Nome))], a.a.primeiroCliente.Nome, a.a.g.Key, a.clientesFilhos.Count()));

        return from clienteAgrupado in clientesFornecedores
               join cliente in _virtualDatabase.ClientesForaPeriodo
               on clienteAgrupado.CnpjInicio equals cliente.CnpjInicio
               select ((Entidade)clienteAgrupado, cliente);
    }

    /// <summary>
    /// Counting distinct CnpjInicio values makes two clients of one group that sell in the same
    /// period count once. For example, sales from roots X, X and Y give 2. Each count is boxed as
    /// object to fit the dictionary's value type.
    /// </summary>
    public Dictionary<Cyreren.Helpers.Datas.Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Cyreren.Helpers.Datas.Periodo> getPeriodo)
    {
        var queryPesquisas = (from venda in _virtualDatabase.Vendas
                              join cliente in _virtualDatabase.Clientes on venda.ClienteID equals cliente.ID
                              select new { venda, cliente })
                              .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.cliente.CnpjInicio)
                              .Select(g => new { Periodo = g.Key, Clientes = g.Distinct().Count() }).ToDictionary(x => x.Periodo, x => (object)x.Clientes);

        return queryPesquisas;
    }

    public Dictionary<Cyreren.Helpers.Datas.Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Cyreren.Helpers.Datas.Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
    {
        // Rows are filtered to the inclusive date range before grouping, so a period with no sales
        // in the range gets no key at all rather than a zero.
        var queryPesquisas = (from venda in _virtualDatabase.VendasForaPeriodo
                              join cliente in _virtualDatabase.ClientesForaPeriodo on venda.ClienteID equals cliente.ID
                              select new { venda, cliente })
                              .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                              .GroupBy(a => getPeriodo(a.venda.Emissao), a => a.cliente.CnpjInicio)
                              .Select(g => new { Periodo = g.Key, Clientes = g.Distinct().Count() })
                              .ToDictionary(x => x.Periodo, x => (object)x.Clientes);

        return queryPesquisas;
    }
}
