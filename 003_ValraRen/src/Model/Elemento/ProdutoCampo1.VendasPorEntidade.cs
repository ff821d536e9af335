/*
 * Groups sales by ProdutoCampo1 entity. Each ProdutoCampo1 is joined to products on Campo1ID, then
 * to sale-product rows on product ID, then to sales on sale ID, and the result is keyed by the
 * ProdutoCampo1 cast to Entidade. One overload reads its tables through ConsultaBancoOptions. The
 * other uses a flag to choose between the full and default table sets on _virtualDatabase. Because
 * every join is an inner join, a ProdutoCampo1 with no sold product gets no dictionary entry at
 * all, rather than an empty sequence.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class ProdutoCampo1 : IElemento, IElementoFiltro
{
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
    {
        // The sales and sale-product tables come from the options in one call, so both are read
        // under the same options.
        var (vendas, vendasProduto) = options.GetTabelasVendasEVendasProdutos(_virtualDatabase);

        var produtosBase = options.GetTabela<VirtualDatabase.DataModel.Produto>(_virtualDatabase);

        // Each sale appears once per matching sale-product row. A sale holding two products that
        // share a ProdutoCampo1 is listed twice in that group.
        return options.GetTabela<VirtualDatabase.DataModel.ProdutoCampo1>(_virtualDatabase)
            .Join(produtosBase,
                produtoCampo1 => produtoCampo1.ID,
                produto => produto.Campo1ID,
                (produtoCampo1, produto) => new
                {
                    produtoCampo1,
                    produto
                })
            .Join(vendasProduto,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new
                {
                    a.produtoCampo1,
                    vendaProduto
                })
            .Join(vendas,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new
                {
                    a.produtoCampo1,
                    venda
                })
            .GroupBy(a => a.produtoCampo1, a => a.venda)
            .Select(g => new
                {
                    ProdutoCampo1 = g.Key,
                    Vendas = g.Select(x => x)
                }
            )
            .ToDictionary(x => (Entidade) x.ProdutoCampo1, x => x.Vendas);
    }

    /// <summary>
    /// Defaults to the default table set, not the full one.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade() => GetVendasPorEntidade(false);

    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
    {
        // Every table below must come from the same set, or rows from the two sets would be joined
        // together.
        var produtosCampos1 = todasAsVendas
            ? _virtualDatabase.TodosProdutosCampos1
            : _virtualDatabase.ProdutosCampos1;

        var produtosBase = todasAsVendas
            ? _virtualDatabase.TodosProdutos
            : _virtualDatabase.Produtos;
        var produtos = produtosCampos1
            .Join(produtosBase,
                produtoCampo1 => produtoCampo1.ID,
                produto => produto.Campo1ID,
                (produtoCampo1, produto) => new
                {
                    produtoCampo1,
                    produto
                });

        var vendasProduto = todasAsVendas
            ? _virtualDatabase.TodasVendasProduto
            : _virtualDatabase.VendasProduto;
        var vendasProdutoMontadas = produtos
            .Join(vendasProduto,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new
                {
                    a.produtoCampo1,
                    vendaProduto
                });

        var vendasBase = todasAsVendas
            ? _virtualDatabase.TodasVendas
            : _virtualDatabase.Vendas;
        var vendas = vendasProdutoMontadas
            .Join(vendasBase,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new
                {
                    a.produtoCampo1,
                    venda
                });

        // GroupBy yields distinct keys, so ToDictionary does not hit duplicate-key conflicts.
        return vendas
            .GroupBy(a => a.produtoCampo1, a => a.venda)
            .Select(g => new
                {
                    ProdutoCampo1 = g.Key,
                    Vendas = g.Select(x => x)
                }
            )
            .ToDictionary(x => (Entidade) x.ProdutoCampo1, x => x.Vendas);
    }

    /// <summary>
    /// Passes false for the table-set flag, like the parameterless overload.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal) =>
        GetVendasPorEntidade(dataInicial, dataFinal, false);
}
