/*
 * Counts, for each entity returned by another filter element's sales query, how many distinct
 * product lines its sold products belong to, and builds this element's own query pairing each line
 * with its product sales. Both counting overloads join lines to products by LinhaID, then join
 * those pairs to the other element's (entity, VendaProduto) pairs by product ID, group by entity
 * and count distinct line IDs. The todasAsVendas flag picks which set of lines, products and sales
 * is read.
 */
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento
{
    public partial class Linha : IElemento, IElementoFiltro
    {
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var linhas = todasAsVendas ? _virtualDatabase.TodasLinhas : _virtualDatabase.LinhasForaPeriodo;
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;
            var entidadesPorLinha = linhas
                .Join(produtos, linha => linha.ID, produto => produto.LinhaID, (linha, produto) => new { linha, produto })
                .Join(elemento.GetQueryVendasProdutos(dataInicial, dataFinal, todasAsVendas), a => a.produto.ID, entidade => entidade.Item2.ProdutoID, (a, entidade) => new { a, entidade })
                .GroupBy(a => a.entidade.Item1, a => a.a.linha)
                .Select(g => new { Linha = g.Key, TotalLinhas = g.Select(x => x.ID).Distinct().Count() });

            // Keys come from GroupBy and so are unique; counts are boxed as object to fit the
            // shared return type.
            return entidadesPorLinha.ToDictionary(x => x.Linha, x => (object)x.TotalLinhas);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // Always reads the ForaPeriodo lines and products; only the sales come from the
            // supplied collections.
            var entidadesPorLinha = _virtualDatabase.LinhasForaPeriodo
                .Join(_virtualDatabase.ProdutosForaPeriodo, linha => linha.ID, produto => produto.LinhaID, (linha, produto) => new { linha, produto })
                .Join(elemento.GetQueryVendasProdutos(vendas, vendasProdutos), a => a.produto.ID, entidade => entidade.Item2.ProdutoID, (a, entidade) => new { a, entidade })
                .GroupBy(a => a.entidade.Item1, a => a.a.linha)
                .Select(g => new { Linha = g.Key, TotalLinhas = g.Select(x => x.ID).Distinct().Count() });

            return entidadesPorLinha.ToDictionary(x => x.Linha, x => (object)x.TotalLinhas);
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
        {
            // Shorthand for the non-todasAsVendas sources.
            return GetQueryVendasProdutos(false);
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
        {
            var linhas = todasAsVendas ? _virtualDatabase.TodasLinhas : _virtualDatabase.Linhas;
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;
            var linhasProdutos = linhas.Join(produtos, linha => linha.ID, produto => produto.LinhaID, (linha, produto) => new { linha, produto });
            var vendasProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;
            // Yields one pair per sale whose product belongs to a listed line; the query runs
            // lazily on enumeration.
            var result = linhasProdutos.Join(vendasProduto, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => ((Entidade)a.linha, vendaProduto));
            
            return result;
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Same as passing todasAsVendas as false.
            return GetQueryVendasProdutos(dataInicial, dataFinal, false);
        }
    }
}
