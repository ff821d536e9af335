/*
 * Groups sale line items by the ProdutoCampo4 record that their product points to, and returns a
 * dictionary keyed by that record as an Entidade. Both overloads follow the same chain of joins:
 * ProdutoCampo4 to product through Campo4ID, product to sale item through ProdutoID, and sale item
 * to sale through VendaID. The first overload reads every set from _virtualDatabase and filters by
 * emission date. The second uses sales and items passed in by the caller.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo4 : IElemento, IElementoFiltro
    {
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // The todasAsVendas choice is applied the same way to all four sources, so the joins
            // never mix the full sets with the ForaPeriodo sets.
            var produtosCampos4 = todasAsVendas ? _virtualDatabase.TodosProdutosCampos4 : _virtualDatabase.ProdutosCampos4ForaPeriodo;   
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;
            var produtosCampos4Produtos = produtosCampos4.Join(produtos, ProdutoCampo4 => ProdutoCampo4.ID, produto => produto.Campo4ID, (ProdutoCampo4, produto) => new { ProdutoCampo4, produto });
            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
            var produtosCampos4ProdutosVendasProdutos = produtosCampos4Produtos.Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new {a, vendaProduto});
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            var produtosCampos4ProdutosVendasProdutosVendas =  produtosCampos4ProdutosVendasProdutos.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda });
            // Both bounds are inclusive, so when dataInicial equals dataFinal, only sales emitted
            // on that one day remain.
            var produtosCampos4ProdutosVendasProdutosVendasFiltradas = produtosCampos4ProdutosVendasProdutosVendas.Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal);
            // Only ProdutoCampo4 records with at least one matching sale get a key. Records with
            // no sales are absent from the dictionary, not mapped to an empty sequence.
            return produtosCampos4ProdutosVendasProdutosVendasFiltradas.GroupBy(a => a.a.a.ProdutoCampo4, a => a.a.vendaProduto).Select(g => new { ProdutoCampo4 = g.Key, VendasProdutos = g.Select(x => x) }).ToDictionary(x => (Entidade)x.ProdutoCampo4, x => x.VendasProdutos);
        }

        /// <summary>
        /// Every ProdutoCampo4 and product is used whatever the period, and no date filter is
        /// applied. A caller's sale item counts only if its sale is also in vendas.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var produtosCampos4ProdutosVendasProdutos = _virtualDatabase.TodosProdutosCampos4.Join(_virtualDatabase.TodosProdutos, ProdutoCampo4 => ProdutoCampo4.ID, produto => produto.Campo4ID, (ProdutoCampo4, produto) => new { ProdutoCampo4, produto }).Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto });
            var produtosCampos4ProdutosVendasProdutosVendas = produtosCampos4ProdutosVendasProdutos.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda });
            return produtosCampos4ProdutosVendasProdutosVendas.GroupBy(a => a.a.a.ProdutoCampo4, a => a.a.vendaProduto).Select(g => new { ProdutoCampo4 = g.Key, VendasProdutos = g.Select(x => x) }).ToDictionary(x => (Entidade)x.ProdutoCampo4, x => x.VendasProdutos);
        }
    }
}
