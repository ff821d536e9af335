/*
 * Groups sales by ProdutoCampo2 record by joining ProdutoCampo2 to Produto on Campo2ID, then to
 * sale-product rows on ProdutoID, then to Venda on VendaID. The overloads differ only in where the
 * four tables come from: query options, a flag choosing between two table sets, or a date range
 * that passes the flag as false.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class ProdutoCampo2 : IElemento, IElementoFiltro
{
    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Venda>> GetVendasPorEntidade(
        ConsultaBancoOptions options)
    {
        var (vendas, vendasProduto) = options.GetTabelasVendasEVendasProdutos(_virtualDatabase);
        var produtos = options.GetTabela<VirtualDatabase.DataModel.Produto>(_virtualDatabase);

        // These are inner joins, so a ProdutoCampo2 with no sales is left out of the dictionary
        // instead of mapping to an empty sequence. A sale holding two products of the same
        // ProdutoCampo2 appears twice in that entry.
        return options.GetTabela<VirtualDatabase.DataModel.ProdutoCampo2>(_virtualDatabase)
            .Join(produtos, produtoCampo2 => produtoCampo2.ID, produto => produto.Campo2ID,
                (produtoCampo2, produto) => new { ProdutoCampo2 = produtoCampo2, produto })
            .Join(vendasProduto, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto })
            .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda })
            .Select(a => new { a.a.a.ProdutoCampo2, a.venda })
            .GroupBy(a => a.ProdutoCampo2, a => a.venda)
            .Select(g => new { ProdutoCampo2 = g.Key, Vendas = g.Select(x => x) })
            .ToDictionary(x => x.ProdutoCampo2 as Entidade, x => x.Vendas);
    }

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Venda>> GetVendasPorEntidade()
    {
        return GetVendasPorEntidade(false);
    }


    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Venda>> GetVendasPorEntidade(
        bool todasAsVendas)
    {
        // The same flag picks the table set for all four joins, so the tables are never mixed
        // across the two sets.
        var produtoCampo2 = todasAsVendas ? _virtualDatabase.TodosProdutosCampos2 : _virtualDatabase.ProdutosCampos2;
        var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;

        var produto = produtoCampo2.Join(
            produtos, produtoCampo2 => produtoCampo2.ID, produto => produto.Campo2ID,
            (produtoCampo2, produto) => new { ProdutoCampo2 = produtoCampo2, produto });

        var vendaProduto = produto.Join(
            todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto,
            a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto });

        // Grouping here matches the options overload above.
        return vendaProduto.Join(
                todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas,
                a => a.vendaProduto.VendaID,
                venda => venda.ID, (a, venda) => new { a, venda })
            .Select(a => new { a.a.a.ProdutoCampo2, a.venda })
            .GroupBy(a => a.ProdutoCampo2, a => a.venda)
            .Select(g => new { ProdutoCampo2 = g.Key, Vendas = g.Select(x => x) })
            .ToDictionary(x => x.ProdutoCampo2 as Entidade, x => x.Vendas);
    }

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Venda>> GetVendasPorEntidade(
        DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetVendasPorEntidade(dataInicial, dataFinal, false);
    }
}
