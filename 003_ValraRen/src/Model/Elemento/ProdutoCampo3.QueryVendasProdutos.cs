/*
 * Counts and lists product sales through their ProdutoCampo3 grouping. Each query joins
 * ProdutoCampo3 rows to products on Campo3ID, then to sale lines on product ID. The per-entity
 * totals take the (entidade, vendaProduto) pairs of another filter element and count the distinct
 * ProdutoCampo3 linked to each of its entities. The virtual database in _virtualDatabase supplies
 * every source collection, and a flag switches between its full sets and its filtered ones.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;
public partial class ProdutoCampo3 : IElemento, IElementoFiltro
{
    /// <summary>
    /// Returns each entity of elemento with the number of distinct ProdutoCampo3 among its sold
    /// products, boxed as object; entities with no matching sale are absent.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade (IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        // When not all sales are wanted, this reads the ForaPeriodo collections, unlike
        // GetQueryVendasProdutos below.
        var campos3 = todasAsVendas ? _virtualDatabase.TodosProdutosCampos3 : _virtualDatabase.ProdutosCampos3ForaPeriodo;
        var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;

        // Inner joins drop products without a matching ProdutoCampo3 or without sales. Example:
        // entity E sold P1 and P2 in group A and P3 in group B, so E maps to 2, since Distinct
        // collapses the repeated A.
        var grupo = campos3.Join(
            produtos,
            ProdutoCampo3 => ProdutoCampo3.ID,
            produto => produto.Campo3ID,
            (ProdutoCampo3, produto) => new
            {
                ProdutoCampo3,
                produto
            })
        .Join(
            elemento.GetQueryVendasProdutos(dataInicial, dataFinal, todasAsVendas),
            a => a.produto.ID,
            entidade => entidade.vendaProduto.ProdutoID,
            (a, entidade) => new
            {
                Entidades = entidade.entidade,
                a.ProdutoCampo3,
            })
        .GroupBy(a => a.Entidades)
        .Select(g => new
        {
            Entidade = g.Key,
            ProdutosCampos3 = g.Select(x => x.ProdutoCampo3.ID).Distinct().Count(),
        })
        .ToDictionary(x => x.Entidade, x => (object)x.ProdutosCampos3);
        return grupo;
    }

    /// <summary>
    /// Same count over caller-supplied sales, always against the ForaPeriodo collections.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        var grupo = _virtualDatabase.ProdutosCampos3ForaPeriodo.Join(
            _virtualDatabase.ProdutosForaPeriodo,
            ProdutoCampo3 => ProdutoCampo3.ID,
            produto => produto.Campo3ID,
            (ProdutoCampo3, produto) => new
            {
                ProdutoCampo3,
                produto
            })
        .Join(
            elemento.GetQueryVendasProdutos(vendas, vendasProdutos),
            a => a.produto.ID,
            entidade => entidade.vendaProduto.ProdutoID,
            (a, entidade) => new
            {
                Entidades = entidade.entidade,
                a.ProdutoCampo3,
            })
        .GroupBy(a => a.Entidades)
        .Select(g => new
        {
            Entidade = g.Key,
            ProdutosCampos3 = g.Select(x => x.ProdutoCampo3.ID).Distinct().Count(),
        })
        .ToDictionary(x => x.Entidade, x => (object)x.ProdutosCampos3);
        return grupo;
    }

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos () => GetQueryVendasProdutos(todasAsVendas: false);
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos (bool todasAsVendas)
    {
        var campos3 = todasAsVendas ? _virtualDatabase.TodosProdutosCampos3 : _virtualDatabase.ProdutosCampos3;
        var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;

        var queryBase = campos3.Join(
            produtos,
            ProdutoCampo3 => ProdutoCampo3.ID,
            produto => produto.Campo3ID,
            (ProdutoCampo3, produto) => new
            {
                ProdutoCampo3,
                produto
            });

        var vendas = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;
        // Each sale line is paired with its product's ProdutoCampo3, viewed as an Entidade, so
        // other elements can group by it.
        var query = queryBase.Join(
            vendas,
            a => a.produto.ID,
            vendaProduto => vendaProduto.ProdutoID,
            (a, vendaProduto) => (Entidades: (Entidade)a.ProdutoCampo3, VendaProduto: vendaProduto));
        return query;
    }
    /// <summary>
    /// Forwards with todasAsVendas false, matching the parameterless overload.
    /// </summary>
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos (DateOnly dataInicial, DateOnly dataFinal) => GetQueryVendasProdutos(dataInicial, dataFinal, todasAsVendas: false);
}
