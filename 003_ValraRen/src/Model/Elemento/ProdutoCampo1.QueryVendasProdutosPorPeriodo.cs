/*
 * Pairs each product field-1 record, cast to Entidade, with the sale items of its products. It
 * joins field records to products on Campo1ID, products to sale items on ProdutoID, and sale items
 * to sales on VendaID. The first overload chooses its collections by a flag and filters on
 * emission date. The second takes the sales and items from the caller.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;
public partial class ProdutoCampo1 : IElemento, IElementoFiltro
{
    /// <summary>
    /// When todasAsVendas is false, all four sources come from the ForaPeriodo collections. Both
    /// date bounds are inclusive, so a 1 to 31 January range keeps a sale emitted on the 31st.
    /// </summary>
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        IEnumerable<ValraRen.VirtualDatabase.DataModel.ProdutoCampo1> produtosCampos1 = !todasAsVendas ? _virtualDatabase.ProdutosCampos1ForaPeriodo : _virtualDatabase.TodosProdutosCampos1;
        IEnumerable<VirtualDatabase.DataModel.Produto> produtos = !todasAsVendas ? _virtualDatabase.ProdutosForaPeriodo : _virtualDatabase.TodosProdutos;

        // Inner join: a field record with no product drops out, and one with two products yields
        // two rows.
        var produtosCampos1Produtos = produtosCampos1
            .Join(produtos, ProdutoCampo1 => ProdutoCampo1.ID, produto => produto.Campo1ID,
            (ProdutoCampo1, produto) => new { ProdutoCampo1, produto });

        IEnumerable<VendaProduto> vendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto;

        var produtosCampos1VendasProduto = produtosCampos1Produtos
            .Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID,
            (a, vendaProduto) => new { a, vendaProduto });

        IEnumerable<Venda> vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;

        // Sale items whose VendaID matches no sale are dropped before the date filter runs.
        return produtosCampos1VendasProduto
            .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID,
            (a, venda) => new { a, venda })
            .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
            .Select(a => ((ValraRen.VirtualDatabase.DataModel.Entidade)a.a.a.ProdutoCampo1, a.a.vendaProduto));
    }

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        // The catalog side always uses the ForaPeriodo collections, whatever sales are passed in.
        // No date filter is applied here.
        var produtosCampos1Produtos = _virtualDatabase.ProdutosCampos1ForaPeriodo
            .Join(_virtualDatabase.ProdutosForaPeriodo, ProdutoCampo1 => ProdutoCampo1.ID, produto => produto.Campo1ID,
            (ProdutoCampo1, produto) => new { ProdutoCampo1, produto });

        var produtosCampos1VendasProduto = produtosCampos1Produtos
            .Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID,
            (a, vendaProduto) => new { a, vendaProduto });

        return produtosCampos1VendasProduto
            .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID,
            (a, venda) => new { a, venda })
            .Select(a => ((ValraRen.VirtualDatabase.DataModel.Entidade)a.a.a.ProdutoCampo1, a.a.vendaProduto));
    }

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
    {
        return GetQueryClientes(false);
    }
}
