using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Linq;
using Cyreren.Helpers;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo4 : IElemento, IElementoFiltro
    {
        #region QTDE PRODUTO
        /// <summary>
        /// Calcula, para cada entidade do elemento filtro, a quantidade de campos 4 de produto distintos vendidos.
        /// Esta função realiza uma junção entre os campos 4, os produtos e as vendas de produtos do elemento, contando os campos 4 distintos de cada entidade.
        /// </summary>
        /// <param name="elemento">Elemento cujas entidades agrupam as vendas de produtos.</param>
        /// <param name="dataInicial">Data inicial para filtrar os dados.</param>
        /// <param name="dataFinal">Data final para filtrar os dados.</param>
        /// <param name="todasAsVendas">Indica se devem ser usadas todas as vendas em vez das do período.</param>
        /// <returns>
        /// Dicionário com a quantidade de campos 4 distintos por entidade.
        /// A chave é a entidade do elemento e o valor é o total de campos 4 distintos vendidos para ela.
        /// </returns>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // When todasAsVendas is false, categories and products come from the ForaPeriodo sets,
            // not the period sets, so products outside the period still match the filter's sales.
            var produtosCampo4ParaUsar = todasAsVendas ? _virtualDatabase.TodosProdutosCampos4 : _virtualDatabase.ProdutosCampos4ForaPeriodo;
            var produtosParaUsar = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;

            // Each sold item yields one row per matching category. Distinct on the category ID
            // stops one category with many items from counting more than once: three items from
            // categories 7, 7 and 9 give 2.
            return produtosCampo4ParaUsar
                   .Join(produtosParaUsar, ProdutoCampo4 => ProdutoCampo4.ID, produto => produto.Campo4ID, (ProdutoCampo4, produto) => new { ProdutoCampo4, produto })
                   .Join(elemento.GetQueryVendasProdutos(dataInicial, dataFinal, todasAsVendas), a => a.produto.ID, entidade => entidade.vendaProduto.ProdutoID, (a, entidade) => new { a, entidade })
                   .GroupBy(m => m.entidade.entidade, m => m.a.ProdutoCampo4)
                   .Select(g => new { Elemento = g.Key, ProdutosCampos4 = g.Select(x => x.ID).Distinct().Count() })
                   .ToDictionary(x => x.Elemento, x => (object)x.ProdutosCampos4);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // Always uses the ForaPeriodo sets. Only the supplied vendas and vendasProdutos limit
            // which sales are counted.
            return _virtualDatabase.ProdutosCampos4ForaPeriodo
                   .Join(_virtualDatabase.ProdutosForaPeriodo, ProdutoCampo4 => ProdutoCampo4.ID, produto => produto.Campo4ID, (ProdutoCampo4, produto) => new { ProdutoCampo4, produto })
                   .Join(elemento.GetQueryVendasProdutos(vendas, vendasProdutos), a => a.produto.ID, entidade => entidade.vendaProduto.ProdutoID, (a, entidade) => new { a, entidade })
                   .GroupBy(m => m.entidade.entidade, m => m.a.ProdutoCampo4)
                   .Select(g => new { Elemento = g.Key, ProdutosCampos4 = g.Select(x => x.ID).Distinct().Count() })
                   .ToDictionary(x => x.Elemento, x => (object)x.ProdutosCampos4);
        }
        #endregion


        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
        {
            return GetQueryVendasProdutos(false);
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
        {
            // Without todasAsVendas, categories, products and items are all the period sets,
            // unlike GetTotalPorEntidade, which uses the ForaPeriodo sets.
            var produtosCampos4ParaUsar = todasAsVendas ? _virtualDatabase.TodosProdutosCampos4 : _virtualDatabase.ProdutosCampos4;
            var produtosParaUsar = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;
            var produtosJoin = produtosCampos4ParaUsar.Join(produtosParaUsar, ProdutoCampo4 => ProdutoCampo4.ID, produto => produto.Campo4ID, (ProdutoCampo4, produto) => new { ProdutoCampo4, produto });

            var vendasProdutosParaUsar = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;
            // Each sale item is paired with its product's category as the entity. Items whose
            // product has no matching category are dropped by the inner join.
            return produtosJoin.Join(vendasProdutosParaUsar, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => (Entidade: (Entidade)a.ProdutoCampo4, VendaProduto: vendaProduto));
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryVendasProdutos(dataInicial, dataFinal, false);
        }

    }
}
