#region

using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase;
using ValraRen.VirtualDatabase.DataModel;

#endregion

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo5 : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Inner joins ProdutoCampo5 to products, then to the other element's pairs by product ID,
        /// groups by that element's entity and counts distinct ProdutoCampo5 IDs. For example, if
        /// entity A sold products P1 and P2 (both Campo5ID 7) and P3 (Campo5ID 9), A maps to 2.
        /// Entities with no matching row get no key, and each count is boxed as object.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial,
            DateOnly dataFinal, bool todasAsVendas)
        {
            // When todasAsVendas is false, the ForaPeriodo collections are used, not the
            // unsuffixed ones that GetQueryVendasProdutos reads.
            var produtosCampos5 = !todasAsVendas
                ? _virtualDatabase.ProdutosCampos5ForaPeriodo
                : _virtualDatabase.TodosProdutosCampos5;

            var produtos = !todasAsVendas
                ? _virtualDatabase.ProdutosForaPeriodo
                : _virtualDatabase.TodosProdutos;

            return produtosCampos5
                .Join(produtos,
                    ProdutoCampo5 => ProdutoCampo5.ID,
                    produto => produto.Campo5ID,
                    (ProdutoCampo5, produto) => new { ProdutoCampo5, produto })
                .Join(elemento.GetQueryVendasProdutos(dataInicial, dataFinal, todasAsVendas),
                    a => a.produto.ID,
                    entidade => entidade.vendaProduto.ProdutoID,
                    (a, entidade) => new { a, entidade })
                .Select(a => new { elemento = a.entidade.Item1, produtoCampo5 = a.a.ProdutoCampo5 })
                .GroupBy(a => a.elemento)
                .Select(g => new { Elemento = g.Key, ProdutosCampos5 = g.Select(x => x.produtoCampo5.ID).Distinct().Count() })
                .ToDictionary(x => x.Elemento, x => (object)x.ProdutosCampos5);
        }

        /// <summary>
        /// Same counting as the date overload, but it always reads the ForaPeriodo collections and
        /// has no todasAsVendas choice.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas,
            IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.ProdutosCampos5ForaPeriodo
                .Join(_virtualDatabase.ProdutosForaPeriodo,
                    ProdutoCampo5 => ProdutoCampo5.ID,
                    produto => produto.Campo5ID,
                    (ProdutoCampo5, produto) => new { ProdutoCampo5, produto })
                .Join(elemento.GetQueryVendasProdutos(vendas, vendasProdutos),
                    a => a.produto.ID,
                    entidade => entidade.vendaProduto.ProdutoID,
                    (a, entidade) => new { a, entidade })
                .Select(a => new { elemento = a.entidade.Item1, produtoCampo5 = a.a.ProdutoCampo5 })
                .GroupBy(a => a.elemento)
                .Select(g => new { Elemento = g.Key, ProdutosCampos5 = g.Select(x => x.produtoCampo5.ID).Distinct().Count() })
                .ToDictionary(x => x.Elemento, x => (object)x.ProdutosCampos5);
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
        {
            return GetQueryVendasProdutos(false);
        }

        /// <summary>
        /// Builds a deferred query, so nothing is read until it is enumerated. Because both joins
        /// are inner joins, products without a matching ProdutoCampo5 and products with no sale
        /// items produce no pairs.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
        {
            var produtosCampos5 = !todasAsVendas
                ? _virtualDatabase.ProdutosCampos5
                : _virtualDatabase.TodosProdutosCampos5;

            var produtos = !todasAsVendas
                ? _virtualDatabase.Produtos
                : _virtualDatabase.TodosProdutos;

            var produtosResultado = produtosCampos5
                .Join(produtos, ProdutoCampo5 => ProdutoCampo5.ID, produto => produto.Campo5ID,
                    (ProdutoCampo5, produto) => new { ProdutoCampo5, produto });

            var vendasProduto = !todasAsVendas
                ? _virtualDatabase.VendasProduto
                : _virtualDatabase.TodasVendasProduto;

            // Each sale item yields one pair per matching ProdutoCampo5, with the ProdutoCampo5
            // cast to Entidade so callers can group on it.
            return produtosResultado.Join(vendasProduto, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => ((Entidade)a.ProdutoCampo5, vendaProduto));
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial,
            DateOnly dataFinal)
        {
            return GetQueryVendasProdutos(dataInicial, dataFinal, false);
        }
    }
}
