/*
 * Aggregates sales data per ProdutoCampo4 record by chaining LINQ inner joins over the virtual
 * database's collections. GetClientesPorEntidade goes from ProdutoCampo4 to products, sale items,
 * sales and clients, and groups the clients under each ProdutoCampo4. GetTotalPorEntidade starts
 * from the filter element's sale items, which are keyed by entity, and counts distinct
 * ProdutoCampo4 IDs per entity.
 */
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;
using System.Collections.Generic;
using System;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo4 : IElemento, IElementoFiltro
    {
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // Inner joins drop rows that have no matching product, sale item, sale or client.
            // Clients are not deduplicated, so a client with several sale items under one
            // ProdutoCampo4 appears once per item.
            return _virtualDatabase.ProdutosCampos4ForaPeriodo
                .Join(_virtualDatabase.ProdutosForaPeriodo, produtoCampo4 => produtoCampo4.ID, produto => produto.Campo4ID, (produtoCampo4, produto) => new { produtoCampo4, produto })
                .Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto })
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda })
                .Join(_virtualDatabase.ClientesForaPeriodo, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
                .GroupBy(a => a.a.a.a.produtoCampo4, a => a.cliente)
                .Select(g => new
                {
                    ProdutoCampo4 = g.Key,
                    Clientes = g.Select(x => x)
                })
                .ToDictionary(
                    x => (Entidade)x.ProdutoCampo4,
                    x => x.Clientes
                );

        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return this.GetTotalPorEntidade(elemento, false);
        }


        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            // The flag switches both sources together so the joined sets stay consistent, and the
            // same flag is passed on to the filter's query.
            var produtosCampos4 = todasAsVendas ? _virtualDatabase.TodosProdutosCampos4 : _virtualDatabase.ProdutosCampos4;
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;

            // Each sale-item entry pairs an entity (Item1) with a sale item (Item2). For example,
            // entity E with three sale items whose products have ProdutoCampo4 IDs 5, 5 and 7 maps
            // to 2, boxed as object.
            var query = produtosCampos4.Join(
                produtos, produtoCampo4 => produtoCampo4.ID, produto => produto.Campo4ID, (produtoCampo4, produto) => new
                {
                    produtoCampo4,
                    produto
                })
                .Join(
                elemento.GetQueryVendasProdutos(todasAsVendas),
                a => a.produto.ID,
                entidade => entidade.Item2.ProdutoID,
                (a, entidade) => new { a, entidade}
                )
                .GroupBy(a => a.entidade.Item1, a => a.a.produtoCampo4)
                .Select(g => new
                {
                    Elemento = g.Key,
                    ProdutosCampos4 = g.Select(x => x.ID).Distinct().Count()
                })
                .ToDictionary(
                    x => x.Elemento,
                    x => (object)x.ProdutosCampos4
                );

            return query;
        }

        /// <summary>
        /// Delegates to the four-argument overload with todasAsVendas set to false.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return this.GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }
    }
}
