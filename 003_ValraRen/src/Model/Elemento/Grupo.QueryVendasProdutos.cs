/*
 * Counts, for each entity, how many distinct groups its sold products belong to, and builds
 * (group, sale-product) pairs that other filters can join against. Groups join to products on
 * GrupoID, and products join to sale-product rows on ProdutoID. The todasAsVendas flag picks the
 * full tables instead of the filtered ones.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class Grupo : IElemento, IElementoFiltro
{
    /// <summary>
    /// Entities with no matching sale-product row don't appear in the result. When todasAsVendas is
    /// false, groups and products come from the ForaPeriodo sets rather than the period-filtered
    /// ones.
    /// </summary>
    public Dictionary<Entidade, object?> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        var grupos = todasAsVendas ? _virtualDatabase.TodosGrupos : _virtualDatabase.GruposForaPeriodo;
        var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;

        return grupos
            .Join(
                produtos,
                grupo => grupo.ID,
                produto => produto.GrupoID,
                (grupo, produto) => new { grupo, produto })
            .Join(
                elemento.GetQueryVendasProdutos(dataInicial, dataFinal, todasAsVendas),
                a => a.produto.ID,
                entidade => entidade.vendaProduto.ProdutoID,
                (a, entidade) => new { a, entidade })
            .GroupBy(a => a.entidade.entidade, a => a.a.grupo)
            .Select(g => new { Elemento = g.Key, Grupos = g.Select(x => x.ID).Distinct().Count() })
            .ToDictionary(x => x.Elemento, x => (object?) x.Grupos);
    }

    /// <summary>
    /// Same count, but the pairs come from the given sales lists. Groups and products here always
    /// come from the ForaPeriodo sets.
    /// </summary>
    public Dictionary<Entidade, object?> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        return _virtualDatabase.GruposForaPeriodo
            .Join(
                _virtualDatabase.ProdutosForaPeriodo,
                grupo => grupo.ID,
                produto => produto.GrupoID,
                (grupo, produto) => new { grupo, produto })
            .Join(
                elemento.GetQueryVendasProdutos(vendas, vendasProdutos),
                a => a.produto.ID,
                entidade => entidade.vendaProduto.ProdutoID,
                (a, entidade) => new { a, entidade })
            .GroupBy(a => a.entidade.entidade, a => a.a.grupo)
            .Select(g => new { Elemento = g.Key, Grupos = g.Select(x => x.ID).Distinct().Count() })
            .ToDictionary(x => x.Elemento, x => (object?) x.Grupos);
    }

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
    {
        return GetQueryVendasProdutos(false);
    }

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
    {
        // When the flag is false, groups, products and sale-product rows all come from the
        // filtered collections.
        var grupos = todasAsVendas ? _virtualDatabase.TodosGrupos : _virtualDatabase.Grupos;
        var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;

        var join = grupos
            .Join(
                produtos,
                grupo => grupo.ID,
                produto => produto.GrupoID,
                (grupo, produto) => new {grupo, produto});

        var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;

        // Yields one pair per sale-product row whose product has a matching group. The group is
        // cast to Entidade so callers can key on it.
        return join.Join(
            vendasProdutos,
            a => a.produto.ID,
            vendaProduto => vendaProduto.ProdutoID,
            (a, vendaProduto) => ((Entidade)a.grupo, vendaProduto));
    }

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetQueryVendasProdutos(dataInicial, dataFinal, false);
    }
}
