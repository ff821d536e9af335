/*
 * Groups clients by their CnpjInicio prefix into ClienteFilial entries, reading from the shared
 * _virtualDatabase. Each entry maps either to that group's sales or to its client records. The
 * sales variants first join clients to sales on ClienteID, so a group appears only when one of its
 * clients has a matching sale. The client variants group the chosen client list directly.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class ClienteAgrupado : IElemento, IElementoFiltro
{
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal,
        bool todasAsVendas)
    {
        // The flag switches both sources together, either to the full lists or to the ForaPeriodo
        // lists, so clients and sales are always joined from the same pair.
        IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;
        IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

        // Both date bounds are inclusive. For example, clients 1 and 2 share a prefix, client 1
        // has three sales in range and client 2 has one: the group holds four rows and becomes one
        // entry with two clients and four sales.
        return (from cliente in clientes
                join venda in vendas on cliente.ID equals venda.ClienteID
                where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                select new
                {
                    CnpjInicio = cliente.CnpjInicio!,
                    Cliente = cliente,
                    Venda = venda
                }into x
                group x by x.CnpjInicio
                into g
                let clientesIDs = g.Select(cliente => (cliente.Cliente.ID, cliente.Cliente!.Nome)).Distinct().ToArray()
                select new
                {
                    g,
                    clientesIDs
                }
                into v
                select new
                {
                    // The display name is the name of the client on the group's first joined row.
                    // The count is the number of distinct (ID, Nome) pairs, not the number of
                    // sales.
                    ClienteAgrupado = new ClienteFilial(v.clientesIDs, v.g.First().Cliente.Nome, v.g.Key, v.clientesIDs.Length),
                    vendas = v.g.Select(x => x.Venda)
                })
            .ToDictionary(x => x.ClienteAgrupado as Entidade, x => x.vendas);
    }

    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(
        IEnumerable<Venda> vendas, 
        IEnumerable<VendaProduto> vendasProdutos)
    {
        // The sales are used exactly as passed in, with no date filter. Clients always come from
        // the full client list.
        return (from cliente in _virtualDatabase.TodosClientes
            join venda in vendas on cliente.ID equals venda.ClienteID
            select new
            {
                CnpjInicio = cliente.CnpjInicio!,
                Cliente = cliente,
                Venda = venda
            } into x
            group x by x.CnpjInicio
            into g
            let clientes = g.Select(cliente => (cliente.Cliente.ID, cliente.Cliente!.Nome)).Distinct().ToArray()
            select new
            {
                g,
                clientes
            }
            into v
            select new
            {
                ClienteAgrupado = new ClienteFilial(v.clientes, v.g.First().Cliente.Nome, v.g.Key, v.clientes.Length),
                vendas = v.g.Select(x => x.Venda)
            })
            .ToDictionary(x => x.ClienteAgrupado as Entidade, x => x.vendas);

    }
    
    /// <summary>
    /// Without an argument, only _virtualDatabase.Clientes is grouped, not the full list.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade() => GetClientesPorEntidade(false);

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
    {
        IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = todasAsVendas 
            ? _virtualDatabase.TodosClientes 
            : _virtualDatabase.Clientes;
        return
            (from g in clientes.GroupBy(cliente => cliente.CnpjInicio)
                let primeiroCliente = g.First()
                let clientesFilhos = g.Select(clienteFilho => (clienteFilho.ID, clienteFilho.Nome)).ToArray()
                select new
                {
                    // Here the count is the number of client records in the group. No Distinct is
                    // applied, because each client appears once in the source list.
                    ClienteFilial = new ClienteFilial(clientesFilhos, primeiroCliente.Nome, g.Key, clientesFilhos.Count()),
                    Clientes = g.Select(x => x)
                })
            .ToDictionary(x => x.ClienteFilial as Entidade, x => x.Clientes);
    }

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal) => GetClientesPorEntidade(dataInicial, dataFinal, false);
}
