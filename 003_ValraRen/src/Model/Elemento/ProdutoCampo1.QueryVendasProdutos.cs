/*
 * Counts, for each Entidade, how many distinct ProdutoCampo1 records appear among the products it
 * sold, and supplies (entidade, vendaProduto) pairs in which the ProdutoCampo1 itself acts as the
 * entidade. Both GetTotalPorEntidade overloads join ProdutoCampo1 to products through Campo1ID,
 * match those products against the pairs produced by another IElementoFiltro, group by entidade
 * and count distinct ProdutoCampo1 IDs. All data comes from the shared _virtualDatabase
 * collections, and the todasAsVendas flag selects which collections are read.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo1 : IElemento, IElementoFiltro
    {
        /// <summary>
        /// An entidade with no matching sale is absent from the result rather than mapped to zero;
        /// each value is a boxed int.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // When todasAsVendas is false this overload reads the ForaPeriodo collections, unlike
            // GetQueryVendasProdutos(bool), which reads ProdutosCampos1 and Produtos.
            var ProdutosCampos1 = !todasAsVendas ? _virtualDatabase.ProdutosCampos1ForaPeriodo : _virtualDatabase.TodosProdutosCampos1;
            var produtos = !todasAsVendas ? _virtualDatabase.ProdutosForaPeriodo : _virtualDatabase.TodosProdutos;
            // Inner join: products whose Campo1ID matches no ProdutoCampo1 are dropped.
            var camposProdutos = (from ProdutoCampo1 in ProdutosCampos1
                                  join produto in produtos on ProdutoCampo1.ID equals produto.Campo1ID
                                  select new { ProdutoCampo1, produto });

            // The other element decides which entidade each sale row belongs to.
            var vendasProdutos = elemento.GetQueryVendasProdutos(dataInicial, dataFinal, todasAsVendas);

            var entidades = from p in camposProdutos
                            join entidade in vendasProdutos on p.produto.ID equals entidade.vendaProduto.ProdutoID
                            select new { p, entidade };

            var query = from p in entidades
                        select new { entidade = p.entidade.entidade, p.p.ProdutoCampo1 };

            var g = from v in query
                    group v.ProdutoCampo1 by v.entidade;


            // Distinct is needed because a ProdutoCampo1 repeats once per matching sale row; e.g.
            // three sales of two products sharing one ProdutoCampo1 give a count of 1.
            var queryProdutosCampos1 = from p in g
                                       select new { Elemento = p.Key, ProdutosCampos1 = p.Select(x => x.ID).Distinct().Count() };

            // Grouping guarantees unique keys, so ToDictionary cannot meet a duplicate.
            var resultado = queryProdutosCampos1.ToDictionary(x => x.Elemento, x => x.ProdutosCampos1 as object);

            return resultado;

        }

        /// <summary>
        /// Always reads the ForaPeriodo collections; only the sale rows come from the supplied
        /// vendas and vendasProdutos.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var camposProdutos = (from ProdutoCampo1 in _virtualDatabase.ProdutosCampos1ForaPeriodo
                                  join produto in _virtualDatabase.ProdutosForaPeriodo on ProdutoCampo1.ID equals produto.Campo1ID
                                  select new { ProdutoCampo1, produto });

            var vendasProdutosQuery = elemento.GetQueryVendasProdutos(vendas, vendasProdutos);

            var entidades = from p in camposProdutos
                            join entidade in vendasProdutosQuery on p.produto.ID equals entidade.vendaProduto.ProdutoID
                            select new { p, entidade };

            var query = from p in entidades
                        select new { entidade = p.entidade.entidade, p.p.ProdutoCampo1 };

            var g = from v in query
                    group v.ProdutoCampo1 by v.entidade;


            var queryProdutos = from p in g
                                select new { Elemento = p.Key, ProdutosCampos1 = p.Select(x => x.ID).Distinct().Count() };

            var resultado = queryProdutos.ToDictionary(x => x.Elemento, x => x.ProdutosCampos1 as object);

            return resultado;
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
        {
            // Defaults to the unflagged collections.
            return GetQueryVendasProdutos(false);
        }

        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
        {
            var ProdutosCampos1 = !todasAsVendas ? _virtualDatabase.ProdutosCampos1 : _virtualDatabase.TodosProdutosCampos1;
            var produtos = !todasAsVendas ? _virtualDatabase.Produtos : _virtualDatabase.TodosProdutos;

            var camposProdutos = from ProdutoCampo1 in ProdutosCampos1
                                 join produto in produtos on ProdutoCampo1.ID equals produto.Campo1ID
                                 select new { ProdutoCampo1, produto };

            // Every VendaProduto whose product has a ProdutoCampo1 yields one pair, so one
            // ProdutoCampo1 can appear many times.
            var vendasProduto = !todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;

            var query = from p in camposProdutos
                        join vendaProduto in vendasProduto on p.produto.ID equals vendaProduto.ProdutoID
                        select new { p.ProdutoCampo1, vendaProduto };

            // The ProdutoCampo1 is stored as the Entidade, so callers group sales by it; the
            // sequence is lazy and re-evaluated on each enumeration.
            return from p in query
                   select new ValueTuple<Entidade, VendaProduto>(p.ProdutoCampo1, p.vendaProduto);

        }

        /// <summary>
        /// Same as the three-argument form with todasAsVendas set to false.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetQueryVendasProdutos(dataInicial, dataFinal, false);
        }
    }
}
