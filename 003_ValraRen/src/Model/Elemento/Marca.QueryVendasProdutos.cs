/*
 * Counts, for each entity of another filter element, how many distinct brands its sale items
 * touch, and pairs brands with sale items. Both GetTotalPorEntidade overloads join brands to
 * products by MarcaID, then join those products by product ID to the (entity, sale item) pairs
 * supplied by the other element, group by that entity and count distinct brand IDs. The
 * GetQueryVendasProdutos overloads pair each brand with the sale items of its products, with
 * todasAsVendas selecting the Todas collections of _virtualDatabase.
 */
using ValraRen.VirtualDatabase;
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Windows;

namespace ValraRen.Model.Elemento;

/// <summary>
/// Gerencia informações para gráficos e tabelas sobre dados da Marca.
/// </summary>
public partial class Marca : IElemento, IElementoFiltro
{
    [SuppressMessage("Style", "IDE0058:Expression value is never used", Justification = "<Pending>")]
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        // When todasAsVendas is false this picks the ForaPeriodo collections, unlike
        // GetQueryVendasProdutos(bool), which picks Marcas and Produtos.
        var marcas = todasAsVendas ? _virtualDatabase.TodasMarcas : _virtualDatabase.MarcasForaPeriodo;
        var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;

        // Example: if an entity's sale items cover products A and B of brand 1 and product C of
        // brand 2, its group holds three brand entries and the count is 2. Entities with no
        // matching sale items get no key rather than zero.
        var entidadesPorMarca = marcas
            .Join(produtos, marca => marca.ID, produto => produto.MarcaID, (marca, produto) => new { marca, produto })
            .Join(elemento.GetQueryVendasProdutos(dataInicial, dataFinal, todasAsVendas), a => a.produto.ID, entidade => entidade.Item2.ProdutoID, (elementoMarca, entidade) => new { elementoMarca, entidade })
            .GroupBy(a => a.entidade.Item1, a => a.elementoMarca.marca)
            .Select(g => new
            {
                Elemento = g.Key,
                Marcas = g.Select(x => x.ID).Distinct().Count()
            });

        // The count is boxed so the result shares the Dictionary<Entidade, object> type; GroupBy
        // gives one group per key, so keys do not collide.
        return entidadesPorMarca.ToDictionary(x => x.Elemento, x => (object)x.Marcas);
    }

    [SuppressMessage("Style", "IDE0058:Expression value is never used", Justification = "<Pending>")]
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        // This overload has no flag and uses the ForaPeriodo collections; which sales count
        // depends only on the vendas and vendasProdutos passed to the element.
        var entidadesPorMarca = _virtualDatabase.MarcasForaPeriodo
            .Join(_virtualDatabase.ProdutosForaPeriodo, marca => marca.ID, produto => produto.MarcaID, (marca, produto) => new { marca, produto })
            .Join(elemento.GetQueryVendasProdutos(vendas, vendasProdutos), a => a.produto.ID, entidade => entidade.Item2.ProdutoID, (elementoMarca, entidade) => new { elementoMarca, entidade })
            .GroupBy(a => a.entidade.Item1, a => a.elementoMarca.marca)
            .Select(g => new
            {
                Elemento = g.Key,
                Marcas = g.Select(x => x.ID).Distinct().Count()
            });

        return entidadesPorMarca.ToDictionary(x => x.Elemento, x => (object)x.Marcas);
    }

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
    {
        // Passes false, so only the Marcas, Produtos and VendasProduto collections are read.
        return GetQueryVendasProdutos(false);
    }

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
    {
        var marcas = todasAsVendas ? _virtualDatabase.TodasMarcas : _virtualDatabase.Marcas;
        var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;
        // Inner join: brands without products drop out here.
        var elementoMarca = marcas.Join(produtos, marca => marca.ID, produto => produto.MarcaID, (marca, produto) => new { marca, produto });
        var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;

        // Each sale item yields one pair, tagged with the brand of its product; products without
        // sale items produce nothing.
        return elementoMarca
            .Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => ((Entidade)a.marca, vendaProduto));
    }

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
    {
        // Passes false for todasAsVendas.
        return GetQueryVendasProdutos(dataInicial, dataFinal, false);
    }
}
