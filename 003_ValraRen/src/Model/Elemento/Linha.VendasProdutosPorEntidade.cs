/*
 * Groups product-sale rows by the line entity they belong to, by joining lines to products,
 * products to product-sale rows, and those rows to their sales. One overload reads all four
 * sources from the virtual database and filters by emission date. The other uses caller-supplied
 * sales and product-sale rows without a date filter.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;
using Entidade = ValraRen.VirtualDatabase.DataModel.Entidade;

namespace ValraRen.Model.Elemento
{
    public partial class Linha : IElemento, IElementoFiltro
    {
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // The flag switches all four sources together between the Todas* and *ForaPeriodo
            // collections, so the joins never mix the two sets.
            var linhas = todasAsVendas ? _virtualDatabase.TodasLinhas : _virtualDatabase.LinhasForaPeriodo;
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;
            // These are inner joins, so a line with no products, or a product with no sale rows,
            // drops out.
            var linhasProdutos = linhas.Join(produtos, linha => linha.ID, produto => produto.LinhaID, (linha, produto) => new { linha, produto });

            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
            var linhasProdutosVendasProdutos = linhasProdutos
                .Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a.linha, a.produto, vendaProduto });

            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            var linhasProdutosVendasProdutosVendas =
                linhasProdutosVendasProdutos
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a.linha, a.produto, a.vendaProduto, venda })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal);


            // A line with no matching sale gets no dictionary entry rather than an empty sequence.
            // GroupBy yields each line once, so ToDictionary gets no duplicate keys.
            var result = linhasProdutosVendasProdutosVendas
                .GroupBy(a => a.linha, a => a.vendaProduto)
                .Select(g => new { Linha = g.Key, VendasProdutos = g.Select(x => x) })
                .ToDictionary(x => x.Linha as Entidade, x => x.VendasProdutos);

            return result;
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // A product-sale row whose VendaID matches no supplied sale is dropped by the final
            // join.
            var linhasProdutos = _virtualDatabase.TodasLinhas.Join(_virtualDatabase.TodosProdutos, linha => linha.ID, produto => produto.LinhaID, (linha, produto) => new { linha, produto });

            var linhasProdutosVendasProdutos = linhasProdutos
                .Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a.linha, a.produto, vendaProduto });

            var linhasProdutosVendasProdutosVendas =
                linhasProdutosVendasProdutos
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a.linha, a.produto, a.vendaProduto, venda });

            var result = linhasProdutosVendasProdutosVendas
                .GroupBy(a => a.linha, a => a.vendaProduto)
                .Select(g => new { Linha = g.Key, VendasProdutos = g.Select(x => x) })
                .ToDictionary(x => x.Linha as Entidade, x => x.VendasProdutos);

            return result;
        }
    }
}
