/*
 * Pairs each sale item with the ProdutoCampo3 entity of its product by chaining inner joins:
 * ProdutoCampo3.ID to product Campo3ID, product ID to sale-item ProdutoID, and sale-item VendaID
 * to sale ID. The date-range overload takes every table from _virtualDatabase and uses a flag to
 * choose between the full tables and the out-of-period tables. The other overload joins sales and
 * sale items supplied by the caller. The returned sequences are query chains that run when
 * enumerated.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo3 : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Returns (ProdutoCampo3, sale item) pairs for sales whose Emissao falls between
        /// dataInicial and dataFinal, both inclusive. For example, equal dates keep a single day.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // The same flag picks all four sources, so products, sale items and sales always come
            // from matching sets.
            var produtoCampo3 = todasAsVendas ? _virtualDatabase.TodosProdutosCampos3 : _virtualDatabase.ProdutosCampos3ForaPeriodo;
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;
            // Inner join, so a ProdutoCampo3 with no products, or a product whose Campo3ID matches
            // no entry, yields nothing.
            var joinProduto = produtoCampo3.Join(inner: produtos,
                                                    outerKeySelector: ProdutoCampo3 => ProdutoCampo3.ID,
                                                    innerKeySelector: produto => produto.Campo3ID,
                                                    (ProdutoCampo3, produto) => new { ProdutoCampo3, produto });
            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
            var joinVendasProduto = joinProduto.Join(inner: vendasProdutos,
                                                        outerKeySelector: a => a.produto.ID,
                                                        innerKeySelector: vendaProduto => vendaProduto.ProdutoID,
                                                        (a, vendaProduto) => new { a, vendaProduto });
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            var products = joinVendasProduto.Join(inner: vendas,
                                                    outerKeySelector: a => a.vendaProduto.VendaID,
                                                    innerKeySelector: venda => venda.ID,
                                                    (a, venda) => new { a, venda })
                                            .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                                            .Select(a => ((Entidade)a.a.a.ProdutoCampo3, a.a.vendaProduto));
            return products;
        }

        /// <summary>
        /// Uses the given sales and sale items with no date filter. A sale item whose VendaID
        /// matches no given sale is dropped.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // Only out-of-period ProdutoCampo3 and product tables are used here, whatever the
            // inputs contain.
            var produtosForaPeriodo = _virtualDatabase.ProdutosCampos3ForaPeriodo;
            var joinProduto = produtosForaPeriodo.Join(inner: _virtualDatabase.ProdutosForaPeriodo,
                                                    outerKeySelector: ProdutoCampo3 => ProdutoCampo3.ID,
                                                    innerKeySelector: produto => produto.Campo3ID,
                                                    (ProdutoCampo3, produto) => new { ProdutoCampo3, produto });
            var joinVendasProduto = joinProduto.Join(inner: vendasProdutos,
                                                        outerKeySelector: a => a.produto.ID,
                                                        innerKeySelector: vendaProduto => vendaProduto.ProdutoID,
                                                        (a, vendaProduto) => new { a, vendaProduto });
            var products = joinVendasProduto.Join(inner: vendas,
                                                    outerKeySelector: a => a.vendaProduto.VendaID,
                                                    innerKeySelector: venda => venda.ID,
                                                    (a, venda) => ((Entidade)a.a.ProdutoCampo3, a.vendaProduto));
            return products;
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
        {
            // Delegates with false to the flagged overload.
            return GetQueryClientes(false);
        }
    }
}
