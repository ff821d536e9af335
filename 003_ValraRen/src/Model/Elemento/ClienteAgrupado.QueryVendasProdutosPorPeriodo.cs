/*
 * Returns each product line sold within a date range, paired with the group of clients that share
 * its buyer's CnpjInicio. Clients with at least one sale in the range are grouped by CnpjInicio
 * into ClienteFilial entries. Each group is then joined back to every client with that prefix,
 * then to their sales and product lines. The todasAsVendas flag picks full or ForaPeriodo sources
 * from _virtualDatabase for every query.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class ClienteAgrupado : IElemento, IElementoFiltro
{
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;
        var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

        var clientesComVendasPeriodo =
            from cliente in clientes
            join venda in vendas on cliente.ID equals venda.ClienteID
            select new { cliente, venda };

        // Both date bounds are inclusive, and Distinct keeps one ID per client however many sales
        // it has in the range.
        var clientesIdsComVendas =
            (from a in clientesComVendasPeriodo
             where a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal
             select a.cliente.ID)
            .Distinct();

        var consultaCliente = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;

        // The first client in each group names it, and the count covers only clients with sales in
        // the range.
        var clientesFilhos =
            from cliente in consultaCliente
            join clienteID in clientesIdsComVendas on cliente.ID equals clienteID
            group cliente by cliente.CnpjInicio into g
            select new { g, primeiroCliente = g.First() } into cta
            select new { cta, clientesFilhos = cta.g.ToArray() } into a
            select new ClienteFilial([.. a.clientesFilhos.Select(x => (x.ID, x.Nome))], a.cta.primeiroCliente.Nome, a.cta.g.Key, a.clientesFilhos.Count());

        var consultaClienteAgrupado = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;

        // Matching on CnpjInicio rather than ID brings back all clients with the prefix, including
        // ones left out of the group.
        var clienteAgrupadoFilial =
            from clienteAgrupado in clientesFilhos
            join cliente in consultaClienteAgrupado on clienteAgrupado.CnpjInicio equals cliente.CnpjInicio
            select new { clienteAgrupado, cliente };

        var consultaVenda = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

        var query =
            from a in clienteAgrupadoFilial
            join venda in consultaVenda on a.cliente.ID equals venda.ClienteID
            select new { a, venda };

        var consultaVendaProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;

        // The date filter is repeated because the joins above bring in sales from any date.
        return
        (from a in query
         join vendaProduto in consultaVendaProduto on a.venda.ID equals vendaProduto.VendaID
         where a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal
         select ((Entidade)a.a.clienteAgrupado!, vendaProduto))
         .Distinct();
    }

}
