/*
 * Groups sales by subgroup: subgroups are inner-joined to products, products to sale-product
 * lines, and those lines to sales, and the matching sales are grouped under each subgroup cast to
 * Entidade. One overload reads the virtual database and keeps sales issued within a date range.
 * The other joins sales and lines supplied by the caller, with no date filter.
 */
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento;

public partial class Subgrupo : IElemento, IElementoFiltro
{
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        // When todasAsVendas is false, all four sources switch to their ForaPeriodo collections,
        // so every join reads from the same set.
        var subgruposSelecionados = todasAsVendas ? _virtualDatabase.TodosSubgrupos : _virtualDatabase.SubgruposForaPeriodo;
        var produtosSelecionados = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;
        var subgrupoProdutoJoin = subgruposSelecionados.Join(produtosSelecionados, subgrupo => subgrupo.ID, produto => produto.SubgrupoID, (subgrupo, produto) => (subgrupo, produto));

        var vendasProdutosSelecionados = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
        var subgrupoVendaProdutoJoin = subgrupoProdutoJoin.Join(vendasProdutosSelecionados, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => (a, vendaProduto));

        var vendasSelecionadas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
        // These are inner joins. A sale with two products from the same subgroup yields two rows,
        // so it appears twice in that subgroup's list. A subgroup with no matching sale gets no
        // key.
        var subgrupoVendasProdutosVendasJoin = subgrupoVendaProdutoJoin.Join(vendasSelecionadas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => (a, venda));

        // Both bounds are inclusive: if dataInicial and dataFinal are the same day, only sales
        // issued on that day are kept.
        return
        (
            from a in subgrupoVendasProdutosVendasJoin
            where a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal
            group a.venda by a.a.a.subgrupo into g
            select (g.Key, Vendas: from x in g select x)
        )
        .ToDictionary(x => (Entidade)x.Key, x => x.Vendas);
    }

    /// <summary>
    /// Uses all subgroups and products but only the given sales and lines. A line whose VendaID
    /// matches none of the given sales is dropped.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        var subgruposSelecionados = _virtualDatabase.TodosSubgrupos;
        var produtosSelecionados = _virtualDatabase.TodosProdutos;
        var subgrupoProdutoJoin = subgruposSelecionados.Join(produtosSelecionados, subgrupo => subgrupo.ID, produto => produto.SubgrupoID, (subgrupo, produto) => (subgrupo, produto));

        var subgrupoVendaProdutoJoin = subgrupoProdutoJoin.Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => (a, vendaProduto));

        var subgrupoVendasProdutosVendasJoin = subgrupoVendaProdutoJoin.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => (a, venda));

        return
        (
            from a in subgrupoVendasProdutosVendasJoin
            group a.venda by a.a.a.subgrupo into g
            select (g.Key, Vendas: from x in g select x)
        )
        .ToDictionary(x => (Entidade)x.Key, x => x.Vendas);
    }

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
    {
        // Delegates to the overload, passing false.
        return GetClientesPorEntidade(false);
    }
}
