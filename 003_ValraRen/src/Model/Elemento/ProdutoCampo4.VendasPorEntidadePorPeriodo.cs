/*
 * Groups sales by the ProdutoCampo4 they reach through their products. Each ProdutoCampo4 is
 * joined to products by Campo4ID, then to sale items by ProdutoID, then to sales by VendaID, and
 * the matched sales are grouped under their ProdutoCampo4 as the dictionary key. The first
 * overload draws every set from _virtualDatabase and filters by emission date. The second joins
 * caller-supplied sales and items without a date filter.
 */
using ValraRen.VirtualDatabase.DataModel;
namespace ValraRen.Model.Elemento;

public partial class ProdutoCampo4 : IElemento, IElementoFiltro
{

    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(
        DateOnly dataInicial,
        DateOnly dataFinal,
        bool todasAsVendas)
    {

        // Each source is chosen by the same flag, so the full sets and the ForaPeriodo sets are
        // never mixed within one call.
        var ProdutosCampo4 = todasAsVendas
            ? _virtualDatabase.TodosProdutosCampos4
            : _virtualDatabase.ProdutosCampos4ForaPeriodo;

        var produtos = todasAsVendas
            ? _virtualDatabase.TodosProdutos
            : _virtualDatabase.ProdutosForaPeriodo;

        // These are inner joins, so a ProdutoCampo4 with no products, or no sold products, gets no
        // dictionary entry at all.
        var ProdutosProdutosCampo4 =
            ProdutosCampo4
            .Join(
                produtos,
                ProdutoCampo4 => ProdutoCampo4.ID,
                produto => produto.Campo4ID,
                (ProdutoCampo4, produto) => new { ProdutoCampo4, produto }
            );

        var vendaProdutos = todasAsVendas
            ? _virtualDatabase.TodasVendasProduto
            : _virtualDatabase.VendasProdutoForaPeriodo;

        var ProdutosVendaProdutos =
            ProdutosProdutosCampo4
            .Join(
                vendaProdutos,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto }
            );

        var vendas = todasAsVendas
            ? _virtualDatabase.TodasVendas
            : _virtualDatabase.VendasForaPeriodo;

        // One row is produced per sale item, so a sale is listed once for each of its items under
        // that entity. For example, a sale with two items whose products share one ProdutoCampo4
        // appears twice in that entity's sequence.
        var vendasPorProdutoCampo4 =
            ProdutosVendaProdutos
                .Join(
                    vendas,
                    a => a.vendaProduto.VendaID,
                    venda => venda.ID,
                    (a, venda) => new { a, venda }
                )
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(
                    a => a.a.a.ProdutoCampo4,
                    a => a.venda
                )
                .Select(g => new
                {
                    ProdutoCampo4 = g.Key,
                    Vendas = g.Select(x => x)
                })
                .ToDictionary(x => (Entidade)x.ProdutoCampo4, x => x.Vendas);

        return vendasPorProdutoCampo4;
    }

    /// <summary>
    /// Uses every ProdutoCampo4 and product, so only the passed sales and items limit the result.
    /// Items whose VendaID matches none of the passed sales are dropped by the last join.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(
        IEnumerable<Venda> vendas,
        IEnumerable<VendaProduto> vendasProdutos)
    {

        var ProdutosCampo4 = _virtualDatabase.TodosProdutosCampos4;

        var produtos = _virtualDatabase.TodosProdutos;

        var ProdutosProdutosCampo4 =
            ProdutosCampo4
            .Join(
                produtos,
                ProdutoCampo4 => ProdutoCampo4.ID,
                produto => produto.Campo4ID,
                (ProdutoCampo4, produto) => new { ProdutoCampo4, produto }
            );

        var ProdutosVendaProdutos =
            ProdutosProdutosCampo4
            .Join(
                vendasProdutos,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto }
            );

        var vendasPorProdutoCampo4 =
            ProdutosVendaProdutos
                .Join(
                    vendas,
                    a => a.vendaProduto.VendaID,
                    venda => venda.ID,
                    (a, venda) => new { a, venda }
                )
                .GroupBy(
                    a => a.a.a.ProdutoCampo4,
                    a => a.venda
                )
                .Select(g => new
                {
                    ProdutoCampo4 = g.Key,
                    Vendas = g.Select(x => x)
                })
                .ToDictionary(x => (Entidade)x.ProdutoCampo4, x => x.Vendas);

        return vendasPorProdutoCampo4;
    }

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
    {
        // Delegates to the flag-taking overload with false.
        var clientesPorProdutoCampo4 = GetClientesPorEntidade(false);

        return clientesPorProdutoCampo4;
    }

}
