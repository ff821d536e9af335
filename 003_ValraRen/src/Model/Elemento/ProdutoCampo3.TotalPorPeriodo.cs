/*
 * Counts, for each period, how many distinct Campo3ID values appear among the products sold, and
 * builds Portuguese help sentences for such totals. Each GetTotalPorPeriodo overload inner-joins
 * sales to their sale lines by sale ID, then to ProdutosForaPeriodo by product ID. It groups each
 * line's Campo3ID under the period that getPeriodo returns for the sale's Emissao date and counts
 * distinct IDs per group. The overloads differ only in where the sales and lines come from.
 */
using Cyreren.Helpers.Datas;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

/// <summary>
/// Representa os <see cref="Campo3"/> do <see cref="Produto"/>.
/// </summary>
public partial class ProdutoCampo3 : IElemento, IElementoFiltro
{
    /// <summary>
    /// Both date bounds are inclusive. Lines whose product is absent from ProdutosForaPeriodo are
    /// dropped by the inner join, and a range with no sales yields an empty dictionary.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
    {
        return _virtualDatabase.VendasForaPeriodo
        .Join(_virtualDatabase.VendasProdutoForaPeriodo,
            venda => venda.ID,
            vendaProduto => vendaProduto.VendaID,
            (venda, vendaProduto) => new { venda, vendaProduto })
        .Join(_virtualDatabase.ProdutosForaPeriodo,
            a => a.vendaProduto.ProdutoID,
            produto => produto.ID,
            (a, produto) => new { a, produto })
        .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
        .GroupBy(a => getPeriodo.Invoke(a.a.venda.Emissao), a => a.produto.Campo3ID)
        .Select(g => new { Campo3 = g.Distinct().Count(), Periodo = g.Key })
        .ToDictionary(x => x.Periodo, x => (object)x.Campo3);
    }

    /// <summary>
    /// Uses the caller's lists as given, with no date filter, so the caller chooses which sales
    /// count.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        return vendas
        .Join(vendasProdutos,
            venda => venda.ID,
            vendaProduto => vendaProduto.VendaID,
            (venda, vendaProduto) => new { venda, vendaProduto })
        .Join(_virtualDatabase.ProdutosForaPeriodo,
            a => a.vendaProduto.ProdutoID,
            produto => produto.ID,
            (a, produto) => new { a, produto })
        .GroupBy(a => getPeriodo.Invoke(a.a.venda.Emissao), a => a.produto.Campo3ID)
        .Select(g => new { Campo3 = g.Distinct().Count(), Periodo = g.Key })
        .ToDictionary(x => x.Periodo, x => (object)x.Campo3);
    }
    /// <summary>
    /// Reads Vendas and VendasProduto instead of the ForaPeriodo sets, but still takes products
    /// from ProdutosForaPeriodo.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
    {
        return _virtualDatabase.Vendas
        .Join(_virtualDatabase.VendasProduto,
            venda => venda.ID,
            vendaProduto => vendaProduto.VendaID,
            (venda, vendaProduto) => new { venda, vendaProduto })
        .Join(_virtualDatabase.ProdutosForaPeriodo,
            a => a.vendaProduto.ProdutoID,
            produto => produto.ID,
            (a, produto) => new { a, produto })
        .GroupBy(a => getPeriodo.Invoke(a.a.venda.Emissao), a => a.produto.Campo3ID)
        .Select(g => new { Campo3 = g.Distinct().Count(), Periodo = g.Key })
        .ToDictionary(x => x.Periodo, x => (object)x.Campo3);
    }

    public string GetAjudaTotal(double total)
    {
        // The singular name is used only when total is exactly 1, so 0 and 1.5 take the plural.
        var nome = total != 1 ? NomePlural : NomeSingular;
        return $"Houve vendas de {FormatoTotal.Invoke(total)} {nome.ToLower()} no período.";
    }

    public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
    {
        var nome = total != 1 ? NomePlural : NomeSingular;
        return $"Há vendas de {FormatoMedia.Invoke(total)} {nome.ToLower()} por {nomePeriodo}, em média.";
    }

    public string GetAjudaMediaPorCliente(double total)
    {
        var nome = total != 1 ? NomePlural : NomeSingular;
        return $"Cada cliente compra, em média, {FormatoMedia.Invoke(total)} {nome.ToLower()}.";
    }
}
