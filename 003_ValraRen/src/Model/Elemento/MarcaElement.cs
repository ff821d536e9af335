/*
 * Groups sale line items by the brand of the product sold, returning a dictionary keyed by brand
 * (as Entidade). Both overloads chain the same inner joins: brand to product on MarcaID, product
 * to sale line on ProdutoID, and sale line to sale on VendaID. One overload reads its collections
 * from _virtualDatabase and filters by emission date, while the other takes sales and lines from
 * the caller.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento
{
    public partial class Marca : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Brands with no matching sale line in the date range are absent from the result, not
        /// mapped to an empty sequence.
        /// </summary>
        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<VirtualDatabase.DataModel.VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // The flag picks the Todas* collections or the *ForaPeriodo ones, and the same choice
            // applies to all four sources so the joins match up.
            var marcas = todasAsVendas ? _virtualDatabase.TodasMarcas : _virtualDatabase.MarcasForaPeriodo;
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;

            var marcasProdutos = marcas.Join(produtos, marca => marca.ID, produto => produto.MarcaID, (marca, produto) => new { marca, produto });

            var vendasProdutosPeriodo = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;

            var marcasProdutosVendasProduto = marcasProdutos.Join(vendasProdutosPeriodo, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto });

            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            // The date filter is inclusive at both ends, so a sale emitted on dataFinal is kept.
            return marcasProdutosVendasProduto
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(_ => _.a.a.marca, _ => _.a.vendaProduto)
                .Select(g => new { Marca = g.Key, VendasProdutos = g.Select(x => x) })
                .ToDictionary(x => (VirtualDatabase.DataModel.Entidade)x.Marca, x => x.VendasProdutos);
        }

        /// <summary>
        /// No date filter applies here; which sales count is decided by the caller's vendas and
        /// vendasProdutos.
        /// </summary>
        public Dictionary<VirtualDatabase.DataModel.Entidade, IEnumerable<VirtualDatabase.DataModel.VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<VirtualDatabase.DataModel.Venda> vendas, IEnumerable<VirtualDatabase.DataModel.VendaProduto> vendasProdutos)
        {
            var marcasProdutos = _virtualDatabase.TodasMarcas.Join(_virtualDatabase.TodosProdutos, marca => marca.ID, produto => produto.MarcaID, (marca, produto) => new { marca, produto });

            var marcasProdutosVendasProduto = marcasProdutos.Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto });

            // A sale line whose VendaID has no match in vendas is dropped by this inner join.
            return marcasProdutosVendasProduto
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda })
                .GroupBy(_ => _.a.a.marca, _ => _.a.vendaProduto)
                .Select(g => new { Marca = g.Key, VendasProdutos = g.Select(x => x) })
                .ToDictionary(x => (VirtualDatabase.DataModel.Entidade)x.Marca, x => x.VendasProdutos);
        }
    }
}
