/*
 * Groups sale-product lines by the subgroup of the product they sell, returning a dictionary keyed
 * by that subgroup cast to Entidade. Both overloads chain the same inner joins (subgroup to
 * product to sale line to sale) and then group the lines by subgroup. The first overload picks its
 * source collections from _virtualDatabase and filters by emission date. The second takes the
 * sales and lines from the caller.
 */
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento
{
    public partial class Subgrupo : IElemento, IElementoFiltro
    {
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(
            DateOnly dataInicial, DateOnly dataFinal,
            bool todasAsVendas
            )
        {
            var subgrupos = !todasAsVendas
                ? _virtualDatabase.SubgruposForaPeriodo
                : _virtualDatabase.TodosSubgrupos;
            var produtos = !todasAsVendas
                ? _virtualDatabase.ProdutosForaPeriodo
                : _virtualDatabase.TodosProdutos;
            var subProd = from subgrupo in subgrupos
                          join produto in produtos
                          on subgrupo.ID equals produto.SubgrupoID
                          select new { subgrupo, produto };
            var vendasProdutos = !todasAsVendas
                ? _virtualDatabase.VendasProdutoForaPeriodo
                : _virtualDatabase.TodasVendasProduto;
            var vendasSubProd = from _subProd in subProd
                                join vendaProduto in vendasProdutos
                                on _subProd.produto.ID equals vendaProduto.ProdutoID
                                select new { _subProd, vendaProduto };
            var vendas = !todasAsVendas
                ? _virtualDatabase.VendasForaPeriodo
                : _virtualDatabase.TodasVendas;
            // Both date bounds are inclusive, so with dataInicial equal to dataFinal only sales
            // emitted on that day count. The inner joins drop lines whose product, subgroup or
            // sale has no match, and a subgroup left with no line gets no key.
            var query = from _vendaSubProd in vendasSubProd
                        join venda in vendas
                        on _vendaSubProd.vendaProduto.VendaID equals venda.ID
                        where venda.Emissao >= dataInicial
                        && venda.Emissao <= dataFinal
                        group _vendaSubProd.vendaProduto by _vendaSubProd._subProd.subgrupo into g
                        select new { Subgrupo = g.Key, VendasProdutos = g.Select(x => x) };
            // Grouping yields one group per distinct subgroup, so ToDictionary gets no duplicate
            // key; the whole query runs here.
            return query.ToDictionary(x => (Entidade)x.Subgrupo, x => (IEnumerable<VendaProduto>)x.VendasProdutos);
        }

        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(
            IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos
            )
        {
            // There is no date filter: the caller's vendas decide which sales count, while
            // subgroups and products come from the full collections.
            var subProd = from subgrupo in _virtualDatabase.TodosSubgrupos
                          join produto in _virtualDatabase.TodosProdutos
                          on subgrupo.ID equals produto.SubgrupoID
                          select new { subgrupo, produto };
            var vendasSubProd = from _subProd in subProd
                                join vendaProduto in vendasProdutos
                                on _subProd.produto.ID equals vendaProduto.ProdutoID
                                select new { _subProd, vendaProduto };
            var query = from _vendaSubProd in vendasSubProd
                        join venda in vendas
                        on _vendaSubProd.vendaProduto.VendaID equals venda.ID
                        group _vendaSubProd.vendaProduto by _vendaSubProd._subProd.subgrupo into g
                        select new { Subgrupo = g.Key, VendasProdutos = g.Select(x => x) };
            return query.ToDictionary(x => (Entidade)x.Subgrupo, x => (IEnumerable<VendaProduto>)x.VendasProdutos);
        }
    }
}
