/*
 * Builds LINQ queries that group customers sharing a CnpjInicio into one ClienteFilial entity,
 * then join each group back to its member customers, or to their sale products. Each group records
 * its members' IDs and names, the first member's name, the key and the member count. The
 * parameterless and date-range overloads pass false for the all-sales flag.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class ClienteAgrupado : IElemento, IElementoFiltro
{
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        // Distinct leaves one ID per customer however many sales it has, so three sales still
        // yield the ID once and the next join does not repeat that customer.
        var idsVendasClientesForaPeriodo = _virtualDatabase.ClientesForaPeriodo
            .Join(vendas, cliente => cliente.ID, venda => venda.ClienteID, (cliente, venda) => cliente.ID)
            .Distinct();

        // Groups are built only from customers that have sales, so the member count excludes the
        // others. The later join to vendas keeps products of those customers only.
        return _virtualDatabase.ClientesForaPeriodo
            .Join(idsVendasClientesForaPeriodo, cliente => cliente.ID, clienteID => clienteID, (cliente, clienteID) => (cliente, clienteID))
            .GroupBy(a => a.cliente.CnpjInicio, a => a.cliente)
            .Select(g => new { g, primeiroCliente = g.First() })
            .Select(a => new { a, clientesFilhos = a.g.ToArray() })
            .Select(a => new ClienteFilial(a.clientesFilhos.Select(x => (x.ID, x.Nome)).ToArray(), a.a.primeiroCliente.Nome, a.a.g.Key, a.clientesFilhos.Count()))
            .Join(_virtualDatabase.ClientesForaPeriodo, clienteAgrupado => clienteAgrupado.CnpjInicio, cliente => cliente.CnpjInicio, (clienteAgrupado, cliente) => (clienteAgrupado, cliente))
            .Join(vendas, a => a.cliente.ID, venda => venda.ClienteID, (a, venda) => (a, venda))
            .Join(vendasProdutos, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => ((Entidade)a.a.clienteAgrupado, vendaProduto))
            .Distinct();
    }

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
    {
        return GetQueryClientes(false);
    }

    /// <summary>
    /// The same source feeds the grouping and the join back. For example, three customers sharing a
    /// CnpjInicio give one ClienteFilial with count 3, paired with each of the three.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
    {
        return (todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes)
            .GroupBy(a => a.CnpjInicio)
            .Select(g => new { g, primeiroCliente = g.First() })
            .Select(a => new { a, clientesFilhos = a.g.ToArray() })
            .Select(a => new ClienteFilial(a.clientesFilhos.Select(x => (x.ID, x.Nome)).ToArray(), a.a.primeiroCliente.Nome, a.a.g.Key, a.clientesFilhos.Count()))
            .Join(todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes, clienteAgrupado => clienteAgrupado.CnpjInicio, cliente => cliente.CnpjInicio, (clienteAgrupado, cliente) =>
                (clienteAgrupado: (Entidade)clienteAgrupado, cliente))
            ;
    }

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetQueryClientes(dataInicial, dataFinal, false);
    }
}
