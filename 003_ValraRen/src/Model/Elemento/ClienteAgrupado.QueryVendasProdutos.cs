/*
 * Reports every sale-product line together with the grouped client entity that bought it, where
 * clients sharing a CnpjInicio are merged into one ClienteFilial. The bool overload picks the full
 * or the default sets of clients, sales and sale products, then chains joins: groups to their
 * clients by CnpjInicio, clients to sales by ID, sales to product lines by sale ID. The query runs
 * lazily on enumeration.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class ClienteAgrupado : IElemento, IElementoFiltro
{
    /// <summary>
    /// Example: clients ID 1 "A" and ID 2 "B" with the same CnpjInicio become one ClienteFilial
    /// named "A" with filiais 2, and product lines from either client's sales pair with it.
    /// </summary>
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
    {
        var query = todasAsVendas
                ? _virtualDatabase.TodosClientes
                : _virtualDatabase.Clientes;
        
        // Each group is copied to an array once, so its (ID, Nome) list and the filiais count come
        // from the same snapshot; the name comes from the group's first client.
        var clientesAgrupados = query.GroupBy(cliente => cliente.CnpjInicio)
                            .Select(g => (g, primeiroCliente: g.First()))
                            .Select(a => (a, clientesFilhos: a.g.ToArray()))
                            .Select(a => new ClienteFilial(
                                                        clientes: a.clientesFilhos
                                                                        .Select(x => (x.ID, x.Nome))
                                                                        .ToArray(), 
                                                        nome: a.a.primeiroCliente.Nome, 
                                                        cnpjInicio:  a.a.g.Key,
                                                        filiais: a.clientesFilhos.Count()
                                                        )
                                                );

        var queryClienteFilial = todasAsVendas
                                ? _virtualDatabase.TodosClientes
                                : _virtualDatabase.Clientes;

        // A group of n clients yields n rows here, each carrying the same ClienteFilial object.
        var queryClienteAgrupadoCliente = clientesAgrupados
                                    .Join(
                                        queryClienteFilial,
                                        clienteAgrupado => clienteAgrupado.CnpjInicio,
                                        cliente => cliente.CnpjInicio,
                                        (clienteAgrupado, cliente) => (clienteAgrupado, cliente));


        var queryVenda = todasAsVendas
                ? _virtualDatabase.TodasVendas
                : _virtualDatabase.Vendas;
        
        var queryVendaCliente = queryClienteAgrupadoCliente
                                .Join(
                                    queryVenda, 
                                    a => a.cliente.ID,
                                    venda => venda.ClienteID,
                                    (a, venda) => (a, venda));

        var queryVendaProduto = todasAsVendas
                ? _virtualDatabase.TodasVendasProduto
                : _virtualDatabase.VendasProduto;
                        
        // Distinct drops repeated pairs, comparing by the tuple members' own equality.
        return queryVendaCliente
            .Join(
                queryVendaProduto,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => ((Entidade)a.a.clienteAgrupado, vendaProduto))
            .Distinct();
    }

    /// <summary>
    /// Forwards to the three-argument overload, passing false.
    /// </summary>
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetQueryVendasProdutos(dataInicial, dataFinal, false);
    }
}
