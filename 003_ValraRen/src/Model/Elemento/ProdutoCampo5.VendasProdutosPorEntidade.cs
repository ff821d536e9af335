/*
 * Groups sale items by the ProdutoCampo5 record their product points to. Both overloads chain
 * three inner joins: ProdutoCampo5 to product on Campo5ID, product to sale item on ProdutoID, and
 * sale item to sale on VendaID. They then group the items and key the dictionary by the
 * ProdutoCampo5 cast to Entidade. The first overload reads every source from _virtualDatabase and
 * filters by emission date, while the second takes sales and items from the caller. An entity with
 * no matching item gets no key, not an empty list.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class ProdutoCampo5 : IElemento, IElementoFiltro
{
    #region public

    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(
          DateOnly dataInicial
        , DateOnly dataFinal
        , bool todasAsVendas
        )
    {
        // todasAsVendas picks either the full collections or the ForaPeriodo ones, and the same
        // choice is made for all four sources below.
        var codigosCampo5 =
            todasAsVendas ?
            _virtualDatabase.TodosProdutosCampos5 :
            _virtualDatabase.ProdutosCampos5ForaPeriodo;

        var relacaoProdutoCampo5 =
            (
            from ProdutoCampo5 in
                codigosCampo5
            join produto in
                todasAsVendas ?
                _virtualDatabase.TodosProdutos :
                _virtualDatabase.ProdutosForaPeriodo
            on
                ProdutoCampo5.ID equals produto.Campo5ID
            select new { ProdutoCampo5, produto }
            );

        var vendasProdutos =
            todasAsVendas ?
            _virtualDatabase.TodasVendasProduto :
            _virtualDatabase.VendasProdutoForaPeriodo;

        var query =
            (
            from produto in
                relacaoProdutoCampo5
            join vendaProduto in
                vendasProdutos
            on
                produto.produto.ID equals vendaProduto.ProdutoID
            select new { produto, vendaProduto }
            );

        var vendas =
            todasAsVendas ?
            _virtualDatabase.TodasVendas :
            _virtualDatabase.VendasForaPeriodo;

        // Both dates are inclusive: with a range of 1 to 31 March, a sale issued on 31 March is
        // kept.
        return
            (
            from v in query
            join venda in
                vendas
            on
                v.vendaProduto.VendaID equals venda.ID
            where
                venda.Emissao >= dataInicial &&
                venda.Emissao <= dataFinal
            group v.vendaProduto by v.produto.ProdutoCampo5 into g
            select new { ProdutoCampo5 = g.Key, VendasProdutos = g.Select(x => x) }
            ).ToDictionary(x => (Entidade)x.ProdutoCampo5, x => x.VendasProdutos);
    }

    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(
          IEnumerable<Venda> vendas
        , IEnumerable<VendaProduto> vendasProdutos
        )
    {
        // The product catalog is always the full one here. Only the sales and items passed in
        // narrow the result, and no date filter is applied.
        var relacaoProdutoCampo5 =
            (
            from ProdutoCampo5 in
                _virtualDatabase.TodosProdutosCampos5
            join produto in
                _virtualDatabase.TodosProdutos
            on
                ProdutoCampo5.ID equals produto.Campo5ID
            select new { ProdutoCampo5, produto }
            );

        var query =
            (
            from produto in
                relacaoProdutoCampo5
            join vendaProduto in
                vendasProdutos
            on
                produto.produto.ID equals vendaProduto.ProdutoID
            select new { produto, vendaProduto }
            );

        // A sale item whose VendaID matches no element of vendas is dropped by the inner join.
        return
            (
            from v in query
            join venda in
                vendas
            on
                v.vendaProduto.VendaID equals venda.ID
            group v.vendaProduto by v.produto.ProdutoCampo5 into g
            select new { ProdutoCampo5 = g.Key, VendasProdutos = g.Select(x => x) }
            ).ToDictionary(x => (Entidade)x.ProdutoCampo5, x => x.VendasProdutos);
    }

    #endregion
}
