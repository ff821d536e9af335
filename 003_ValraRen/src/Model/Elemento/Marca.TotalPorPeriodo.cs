/*
 * Counts the distinct brands sold in each period and builds the Portuguese help texts for brand
 * totals and averages. Every query starts from sale lines and follows product to brand through
 * inner joins, so only brands with at least one matching sale appear. The virtual database
 * supplies the data. The three totals differ only in their data source and in whether a date range
 * is applied.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;

namespace ValraRen.Model.Elemento;

public partial class Marca : IElemento, IElementoFiltro
{
    /// <summary>
    /// Joins brand to product by MarcaID, product to the given sale lines, line to sale, and sale
    /// to client. Because the joins are inner, the result has one pair for each matching sale line.
    /// A client who bought two items of the same brand therefore appears twice with that brand.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        return _virtualDatabase.MarcasForaPeriodo
            .Join(_virtualDatabase.ProdutosForaPeriodo,
                marca => marca.ID,
                produto => produto.MarcaID,
                (marca, produto) => new { marca, produto })
            .Join(vendasProdutos,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto })
            .Join(vendas,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new { a, venda })
            .Join(_virtualDatabase.ClientesForaPeriodo,
                a => a.venda.ClienteID,
                cliente => cliente.ID,
                (a, cliente) => ((Entidade)a.a.a.marca, cliente));
    }

    /// <summary>
    /// Groups every sale line by the period of its sale's emission date. Each period is mapped to
    /// its number of distinct brands. For example, lines whose products belong to brands 1, 1 and 2
    /// count as 2. Periods without sales get no key.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
    {
        // The values are boxed as object to fit the shared Dictionary<Periodo, object> return
        // type.
        return (from venda in _virtualDatabase.Vendas
                join vendaProduto in _virtualDatabase.VendasProduto on venda.ID equals vendaProduto.VendaID
                join produto in _virtualDatabase.Produtos on vendaProduto.ProdutoID equals produto.ID
                group new { venda, vendaProduto, produto } by getPeriodo(venda.Emissao)
            into g
                select new
                {
                    Periodo = g.Key,
                    Marcas = g.Select(x => x.produto.MarcaID).Distinct().Count()
                }).ToDictionary(x => x.Periodo, x => (object)x.Marcas);
    }

    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
    {
        // Same count as the first overload, but drawn from the ForaPeriodo collections. It keeps
        // only sales whose emission date falls between dataInicial and dataFinal, with both ends
        // included.
        return (from venda in _virtualDatabase.VendasForaPeriodo
                join vendaProduto in _virtualDatabase.VendasProdutoForaPeriodo on venda.ID equals vendaProduto.VendaID
                join produto in _virtualDatabase.ProdutosForaPeriodo on vendaProduto.ProdutoID equals produto.ID
                where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                group new { venda, vendaProduto, produto } by getPeriodo(venda.Emissao)
            into g
                select new { Periodo = g.Key, Marcas = g.Select(x => x.produto.MarcaID).Distinct().Count() })
            .ToDictionary(x => x.Periodo, x => (object)x.Marcas);
    }

    /// <summary>
    /// Uses the caller's sales and sale lines, but resolves products through ProdutosForaPeriodo.
    /// Lines whose product is missing there are dropped by the join.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        return (from venda in vendas
                join vendaProduto in vendasProdutos on venda.ID equals vendaProduto.VendaID
                join produto in _virtualDatabase.ProdutosForaPeriodo on vendaProduto.ProdutoID equals produto.ID
                group new { venda, vendaProduto, produto } by getPeriodo(venda.Emissao)
            into g
                select new
                {
                    Periodo = g.Key,
                    Marcas = g.Select(x => x.produto.MarcaID).Distinct().Count()
                }).ToDictionary(x => x.Periodo, x => (object)x.Marcas);
    }

    public string GetAjudaTotal(double total)
    {
        // The singular name is chosen only when total is exactly 1. Any other value, including 0
        // or 1.5, takes the plural.
        var nomeMarca = total == 1 ? NomeSingular : NomePlural;

        return $"Há {FormatoTotal(total)} {nomeMarca.ToLower()} com vendas no período.";
    }

    public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
    {
        var nomeMarca = total == 1 ? NomeSingular : NomePlural;
        // nomePeriodo is inserted as given, so the caller supplies its grammatical form.
        return $"Há vendas de {FormatoMedia(total)} {nomeMarca.ToLower()} por {nomePeriodo}, em média.";
    }

    public string GetAjudaMediaPorCliente(double total)
    {
        var nomeMarca = total == 1 ? NomeSingular : NomePlural;
        return $"Cada cliente compra, em média, {FormatoMedia(total)} {nomeMarca.ToLower()}.";
    }
}
