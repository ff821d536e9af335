/*
 * Groups sale line items by the CnpjInicio of the client that made each sale and returns one
 * dictionary entry per group. The key is a ClienteFilial built from that group's clients, and the
 * value is the group's sale items. The first overload picks its clients, sales and items from
 * _virtualDatabase and filters by sale date. The second takes sales and items from the caller.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class ClienteAgrupado : IElemento, IElementoFiltro
    {
        /// <summary>
        /// When todasAsVendas is true, it reads the full client, sale and item sets. Otherwise it
        /// reads the ForaPeriodo sets.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var clientesQuery = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;
            var vendasQuery = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            // These are inner joins, so clients with no sales and sales with no matching client
            // drop out here.
            var clientesVendasQuery = from cliente in clientesQuery
                                      join venda in vendasQuery on cliente.ID equals venda.ClienteID
                                      select new { cliente, venda };

            var vendaProdutosQuery = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
            return (from cvp in clientesVendasQuery
                    join vendaProduto in vendaProdutosQuery on cvp.venda.ID equals vendaProduto.VendaID
                    where (cvp.venda.Emissao >= dataInicial
                        && cvp.venda.Emissao <= dataFinal)
                    group new { cvp.cliente, vendaProduto } by cvp.cliente.CnpjInicio into g
                    select new
                    {
                        // Each client repeats once per sale item in the group, so Distinct is
                        // needed. Example: clients 1 and 2 share a CnpjInicio and have three items
                        // between them, which gives two children and three items.
                        clientesFilhos = g.Select(cliente => (cliente.cliente.ID, cliente.cliente.Nome))
                                        .Distinct()
                                        .ToArray(),
                        g
                    } into a
                    select new
                    {
                        // The name comes from whichever row is first in the group, and the count
                        // is the number of distinct (ID, Nome) pairs.
                        ClienteAgrupado = new ClienteFilial(a.clientesFilhos, a.g.First().cliente.Nome, a.g.Key, a.clientesFilhos.Length),
                        VendasProdutos = a.g.Select(x => x.vendaProduto)
                    })
                    .ToDictionary(x => (Entidade)x.ClienteAgrupado, x => x.VendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var clientesVendasQuery = from cliente in _virtualDatabase.TodosClientes
                                      join venda in vendas on cliente.ID equals venda.ClienteID
                                      select new { cliente, venda };

            return (from cvp in clientesVendasQuery
                    join vendaProduto in vendasProdutos on cvp.venda.ID equals vendaProduto.VendaID
                    group new { cvp.cliente, vendaProduto } by cvp.cliente.CnpjInicio into g
                    select new
                    {
                        clientesFilhos = g.Select(cliente => (cliente.cliente.ID, cliente.cliente.Nome))
                                        .Distinct()
                                        .ToArray(),
                        g
                    } into a
                    select new
                    {
                        ClienteAgrupado = new ClienteFilial(a.clientesFilhos, a.g.First().cliente.Nome, a.g.Key, a.clientesFilhos.Length),
                        VendasProdutos = a.g.Select(x => x.vendaProduto)
                    })
                    .ToDictionary(x => (Entidade)x.ClienteAgrupado, x => x.VendasProdutos);
        }
    }

}
