/*
 * Groups sales by product line for this partial Linha class. Each GetVendasPorEntidade overload
 * joins lines to products, then to sale items, then to sales. It groups the result by line and
 * keeps each sale once per line. The first overload reads every source from _virtualDatabase and
 * filters by date. The second takes sales and sale items from the caller and does not filter by
 * date.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class Linha : IElemento, IElementoFiltro
{
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal,
        bool todasAsVendas)
    {
        // The flag picks the same kind of set for all four sources, either every record or the
        // out-of-period ones, so the joins never mix the two.
        var linhasPeriodo = todasAsVendas ? _virtualDatabase.TodasLinhas : _virtualDatabase.LinhasForaPeriodo;
        var produtosPeriodo = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;
        var linhasProdutos = linhasPeriodo
            .Join(produtosPeriodo,
                linha => linha.ID,
                produto => produto.LinhaID,
                (linha, produto) => new { linha, produto });

        var vendasProdutoPeriodo =
            todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;

        var linhasProdutosVendasProdutos =
            linhasProdutos.Join(vendasProdutoPeriodo,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto });

        var vendasPeriodo = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

        // After the joins, a sale with several items of one line appears once per item; Distinct
        // leaves it once. A line with no sale in range gets no key. Both date bounds are
        // inclusive, so a sale emitted on dataFinal counts.
        return linhasProdutosVendasProdutos
            .Join(vendasPeriodo,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new { a, venda })
            .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
            .GroupBy(a => a.a.a.linha,
                a => a.venda)
            .Select(g => new { Linha = g.Key, Vendas = g.Select(x => x).Distinct() })
            .ToDictionary(x => (Entidade)x.Linha, x => x.Vendas);
    }

    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas,
        IEnumerable<VendaProduto> vendasProdutos)
    {
        // The given sales and items are matched against every line and product, whatever the
        // period.
        var linhasProdutos = _virtualDatabase.TodasLinhas
            .Join(_virtualDatabase.TodosProdutos,
                linha => linha.ID,
                produto => produto.LinhaID,
                (linha, produto) => new { linha, produto });

        var linhasProdutosVendasProdutos =
            linhasProdutos.Join(vendasProdutos,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto });

        return linhasProdutosVendasProdutos
            .Join(vendas,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new { a, venda })
            .GroupBy(a => a.a.a.linha,
                a => a.venda)
            .Select(g => new { Linha = g.Key, Vendas = g.Select(x => x).Distinct() })
            .ToDictionary(x => (Entidade)x.Linha, x => x.Vendas);
    }

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
    {
        // Delegates to the bool overload with false.
        return GetClientesPorEntidade(false);
    }
}
