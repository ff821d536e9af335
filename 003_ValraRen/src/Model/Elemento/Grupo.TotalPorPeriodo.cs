/*
 * Counts how many distinct product groups had sales in each period and lists group/client pairs
 * from sales. Each count overload joins sales to their items and items to products, buckets each
 * row by the period that getPeriodo assigns to the sale's issue date, and counts distinct GrupoID
 * values per bucket. The overloads differ only in their data source: the database's current data,
 * its out-of-period data filtered by date, or lists the caller supplies.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;

namespace ValraRen.Model.Elemento;

public partial class Grupo : IElemento, IElementoFiltro
{
    /// <summary>
    /// Yields one (group, client) pair per matching sale item, so a client who bought several
    /// products of one group appears that many times.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas,
        IEnumerable<VendaProduto> vendasProdutos) =>
        from grupo in _virtualDatabase.GruposForaPeriodo
        join produto in _virtualDatabase.ProdutosForaPeriodo on grupo.ID equals produto.GrupoID
        join vendaProduto in vendasProdutos on produto.ID equals vendaProduto.ProdutoID
        join venda in vendas on vendaProduto.VendaID equals venda.ID
        join cliente in _virtualDatabase.ClientesForaPeriodo on venda.ClienteID equals cliente.ID
        select ((Entidade)grupo, cliente);

    /// <summary>
    /// Grouping merges dates only when getPeriodo returns equal Periodo values for them. Example:
    /// one month with items from groups A, A and B maps that period to 2. Periods without sales get
    /// no key, and each count is boxed as object.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo) =>
        (from venda in _virtualDatabase.Vendas
            join vendaProduto in _virtualDatabase.VendasProduto on venda.ID equals vendaProduto.VendaID
            join produto in _virtualDatabase.Produtos on vendaProduto.ProdutoID equals produto.ID
            group produto by getPeriodo(venda.Emissao)
            into g
            select new { Periodo = g.Key, Grupos = g.Select(x => x.GrupoID).Distinct().Count() })
        .ToDictionary(x => x.Periodo, x => (object)x.Grupos);

    /// <summary>
    /// Both date bounds are inclusive, and only sales dated within them are counted.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(
        Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal) =>
        (from venda in _virtualDatabase.VendasForaPeriodo
            join vendaProduto in _virtualDatabase.VendasProdutoForaPeriodo on venda.ID equals vendaProduto.VendaID
            join produto in _virtualDatabase.ProdutosForaPeriodo on vendaProduto.ProdutoID equals produto.ID
            where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
            group produto by getPeriodo(venda.Emissao)
            into g
            select new { Periodo = g.Key, Grupos = g.Select(x => x.GrupoID).Distinct().Count() })
        .ToDictionary(x => x.Periodo, x => (object)x.Grupos);

    /// <summary>
    /// Only products found in ProdutosForaPeriodo are counted, so items whose product is missing
    /// there are dropped.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(
        Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos) =>
        (from venda in vendas
            join vendaProduto in vendasProdutos on venda.ID equals vendaProduto.VendaID
            join produto in _virtualDatabase.ProdutosForaPeriodo on vendaProduto.ProdutoID equals produto.ID
            group produto by getPeriodo(venda.Emissao)
            into g
            select new { Periodo = g.Key, Grupos = g.Select(x => x.GrupoID).Distinct().Count() })
        .ToDictionary(x => x.Periodo, x => (object)x.Grupos);

    /// <summary>
    /// The singular name is used only when total is exactly 1, so 1.5 reads as plural.
    /// </summary>
    public string GetAjudaTotal(double total) =>
        $"Há {FormatoTotal(total)} {(total == 1 ? NomeSingular : NomePlural).ToLower()} com vendas no período.";

    public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo) =>
        $"Há vendas de {FormatoMedia(total)} {(total == 1 ? NomeSingular : NomePlural).ToLower()} por {nomePeriodo}, em média.";

    public string GetAjudaMediaPorCliente(double total) =>
        $"Cada cliente compra, em média, {FormatoMedia(total)} {(total == 1 ? NomeSingular : NomePlural).ToLower()}.";
}
