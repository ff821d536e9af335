/*
 * Groups sale items by the ProdutoCampo3 of their product, returning a dictionary from each
 * ProdutoCampo3 (as Entidade) to its VendaProduto rows. Both overloads chain inner joins:
 * ProdutoCampo3 to product by Campo3ID, product to sale item by ProdutoID, and sale item to sale
 * by VendaID.
 */
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento {
    public partial class ProdutoCampo3 : IElemento, IElementoFiltro {
        /// <summary>
        /// When todasAsVendas is false, every source is the virtual database's ForaPeriodo set;
        /// when true, it is the full set.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal,
            bool todasAsVendas) {
            var ProdutosCampos3 = !todasAsVendas ? _virtualDatabase.ProdutosCampos3ForaPeriodo : _virtualDatabase.TodosProdutosCampos3;
            var produtos = !todasAsVendas ? _virtualDatabase.ProdutosForaPeriodo : _virtualDatabase.TodosProdutos;
            // Pairs each ProdutoCampo3 with each product whose Campo3ID equals its ID; a
            // ProdutoCampo3 with no products drops out here.
            var _ = from ProdutoCampo3 in ProdutosCampos3
                                          join produto in produtos on ProdutoCampo3.ID equals produto.Campo3ID
                                          select new { ProdutoCampo3, produto };
            var vendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto;
            var vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;
            return _.Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID,
                    (a, vendaProduto) => new { a, vendaProduto })
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda })
                .Where(a => { return a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal; })
                .Select(a => new { a.a.a.ProdutoCampo3, a.a.vendaProduto })
                .GroupBy(x => x.ProdutoCampo3)
                .Select(g => new { ProdutoCampo3 = g.Key, VendasProdutos = g.Select(x => { return x.vendaProduto; }) })
                .ToDictionary(x => (Entidade)x.ProdutoCampo3, x => x.VendasProdutos)
            ;
        }

        /// <summary>
        /// Uses the caller's sales and sale items with no date filter, matched against all
        /// ProdutosCampos3 and products; an item whose sale is not in vendas is dropped.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas,
            IEnumerable<VendaProduto> vendasProdutos) {
            var _ = from ProdutoCampo3 in _virtualDatabase.TodosProdutosCampos3
                                          join produto in _virtualDatabase.TodosProdutos on ProdutoCampo3.ID equals produto.Campo3ID
                                          select new { ProdutoCampo3, produto };
            return _.Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID,
                    (a, vendaProduto) => new { a, vendaProduto })
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda })
                .Select(a => new { a.a.a.ProdutoCampo3, a.a.vendaProduto })
                .GroupBy(x => x.ProdutoCampo3)
                .Select(g => new { ProdutoCampo3 = g.Key, VendasProdutos = g.Select(x => { return x.vendaProduto; }) })
                .ToDictionary(x => (Entidade)x.ProdutoCampo3, x => x.VendasProdutos)
            ;
        }
    }

}
