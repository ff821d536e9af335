/*
 * Groups product sale lines by the ProdutoCampo2 record of their product. Both overloads join
 * ProdutoCampo2 to products on Campo2ID, then to sale lines on ProdutoID, then to sales on
 * VendaID. They then group the sale lines by their ProdutoCampo2 and return a dictionary keyed by
 * that record cast to Entidade. The first overload reads all four sources from _virtualDatabase
 * and filters by emission date, while the second takes sales and sale lines from the caller.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class ProdutoCampo2 : IElemento, IElementoFiltro
{
    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(
        DateOnly dataInicial,
        DateOnly dataFinal,
        bool todasAsVendas)
    {
        // The same todasAsVendas flag selects either the full tables or the ForaPeriodo sets for
        // all four sources, so the joins always combine data from one consistent set.
        var produtosCampos2 = todasAsVendas ? _virtualDatabase.TodosProdutosCampos2 : _virtualDatabase.ProdutosCampos2ForaPeriodo;

        var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;

        // These are inner joins, so a product whose Campo2ID matches no ProdutoCampo2 is dropped
        // along with its sales.
        var produtosCampos2Produtos = produtosCampos2.Join(
            produtos,
            ProdutoCampo2 => ProdutoCampo2.ID,
            produto => produto.Campo2ID,
            (ProdutoCampo2, produto) => new
            {
                ProdutoCampo2,
                produto
            });

        var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;

        var produtosCampos2VendasProdutos = produtosCampos2Produtos.Join(
            vendasProdutos,
            a => a.produto.ID,
            vendaProduto => vendaProduto.ProdutoID,
            (a, vendaProduto) => new
            {
                a,
                vendaProduto
            });

        var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

        var produtosCampos2VendasProdutosVendas = produtosCampos2VendasProdutos.Join(
            vendas,
            a => a.vendaProduto.VendaID,
            venda => venda.ID,
            (a, venda) => new
            {
                a,
                venda
            });

        // Both date bounds are inclusive, so dataInicial equal to dataFinal keeps that single day.
        // A ProdutoCampo2 with no sale in range gets no key at all, rather than an empty sequence.
        var vendasProdutosPorCampo2 = produtosCampos2VendasProdutosVendas.Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal).GroupBy(
            a =>
            {
                return a.a.a.ProdutoCampo2;
            },
            a =>
            {
                return a.a.vendaProduto;
            });


        return vendasProdutosPorCampo2.Select(g => new
        {
            ProdutoCampo2 = g.Key,
            VendasProdutos = g.Select(x => x)
        }).ToDictionary(x => (Entidade)x.ProdutoCampo2, x => x.VendasProdutos);

    }

    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(
        IEnumerable<Venda> vendas,
        IEnumerable<VendaProduto> vendasProdutos)
    {
        // Only the sales side comes from the arguments. Products and ProdutoCampo2 always come
        // from the full tables.
        var produtosCampos2Produtos = _virtualDatabase.TodosProdutosCampos2.Join(
            _virtualDatabase.TodosProdutos,
            ProdutoCampo2 => ProdutoCampo2.ID,
            produto => produto.Campo2ID,
            (ProdutoCampo2, produto) => new
            {
                ProdutoCampo2,
                produto
            });

        var produtosCampos2VendasProdutos = produtosCampos2Produtos.Join(
            vendasProdutos,
            a => a.produto.ID,
            vendaProduto => vendaProduto.ProdutoID,
            (a, vendaProduto) => new
            {
                a,
                vendaProduto
            });

        // Sale lines whose VendaID is not among the given sales are dropped here.
        var produtosCampos2VendasProdutosVendas = produtosCampos2VendasProdutos.Join(
            vendas,
            a => a.vendaProduto.VendaID,
            venda => venda.ID,
            (a, venda) => new
            {
                a,
                venda
            });

        // No date filter is applied here, so any period limit must already be reflected in the
        // inputs.
        var vendasProdutosPorCampo2 = produtosCampos2VendasProdutosVendas.GroupBy(
            a =>
            {
                return a.a.a.ProdutoCampo2;
            },
            a =>
            {
                return a.a.vendaProduto;
            });

        return vendasProdutosPorCampo2.Select(g => new
        {
            ProdutoCampo2 = g.Key,
            VendasProdutos = g.Select(x => x)
        }).ToDictionary(x => (Entidade)x.ProdutoCampo2, x => x.VendasProdutos);
    }
}
