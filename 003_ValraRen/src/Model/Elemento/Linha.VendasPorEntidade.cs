/*
 * Groups sales by product line. Each overload joins lines to their products, products to
 * sale-product rows and those rows to sales, then groups the sales under the line they reached.
 * The tables come either from the options' selection against the shared _virtualDatabase, or, in
 * the bool overload, from its full or default collections. Lines with no matching sale produce no
 * dictionary entry, because every join is an inner join.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Extensions;
using DataModel = ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class Linha : IElemento, IElementoFiltro
{
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
    {
        // Sales and sale-product tables come from one options call, so both reflect the same
        // selection.
        var (vendas, vendasProduto) = options.GetTabelasVendasEVendasProdutos(_virtualDatabase);

        var linhas = options.GetTabela<DataModel.Linha>(_virtualDatabase);
        var produtos = options.GetTabela<DataModel.Produto>(_virtualDatabase);

        return linhas.Join(produtos, linha => linha.ID, produto => produto.LinhaID, (linha, produto) => new { linha, produto })
                .Join(vendasProduto, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto })
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda })
                .GroupBy(a => a.a.a.linha, a => a.venda)
                .Select(g => new { Linha = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Linha, x => x.Vendas);
    }

    /// <summary>
    /// Uses the default, non-full collections.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade() => GetVendasPorEntidade(todasAsVendas: false);

    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
    {
        // True picks the Todas* collections and false the default ones; the same flag chooses all
        // four tables so they stay consistent with each other.
        var linhas = todasAsVendas ? _virtualDatabase.TodasLinhas : _virtualDatabase.Linhas;
        var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;

        var linhasProdutos = linhas.Join(produtos, linha => linha.ID, produto => produto.LinhaID,
                                         (linha, produto) => new {linha, produto});

        var vendasProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;

        var linhasProdutosVendasProduto = linhasProdutos.Join(vendasProduto, a => a.produto.ID,
                                                              vendaProduto => vendaProduto.ProdutoID,
                                                              (a, vendaProduto) => new {a, vendaProduto});

        var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

        return linhasProdutosVendasProduto
            .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new {a, venda})
            .GroupBy(x => x.a.a.linha, x => x.venda)
            .Select(g => new {Linha = g.Key, Vendas = g.Select(x => x).Distinct()})
            .ToDictionary(x => (Entidade)x.Linha, x => x.Vendas);
    }

    /// <summary>
    /// Delegates to the three-argument overload with false as the last argument.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetVendasPorEntidade(dataInicial, dataFinal, false);
    }
}
