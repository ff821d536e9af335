/*
 * Counts, for each period, how many distinct Campo5ID values occur among the products sold. Each
 * overload inner-joins sales to their sale-product rows by VendaID and then to ProdutosForaPeriodo
 * by ProdutoID, groups by the period that getPeriodo gives for the sale's Emissao, and boxes each
 * count as object. The overloads differ only in where sales come from. The help-text methods
 * choose the singular or plural name from the total.
 */
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Linq;
using Periodo = Cyreren.Helpers.Datas.Periodo;

namespace ValraRen.Model.Elemento;

public partial class ProdutoCampo5 : IElemento, IElementoFiltro
{
    /// <summary>
    /// Both date bounds are inclusive. Periods with no matching sales get no key. Example: January
    /// sales of products with Campo5ID 3, 3 and 7 give January → 2.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
    {
        return
        (
            from venda in _virtualDatabase.VendasForaPeriodo
            join vendaProduto in _virtualDatabase.VendasProdutoForaPeriodo
            on venda.ID equals vendaProduto.VendaID
            join produto in _virtualDatabase.ProdutosForaPeriodo
            on vendaProduto.ProdutoID equals produto.ID
            where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
            select (venda, vendaProduto, produto)
            into x
            group x by getPeriodo(x.venda.Emissao) into g
            let Campo5 = g.Select(x => x.produto.Campo5ID).Distinct().Count()
            select new { Periodo = g.Key, Campo5 }
        ).ToDictionary(x => x.Periodo, x => (object)x.Campo5);
    }

    /// <summary>
    /// Applies no date filter, so the caller's lists set the range. Sale-product rows whose
    /// ProdutoID matches no product are dropped by the inner join.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        return
        (
            from venda in vendas
            join vendaProduto in vendasProdutos
            on venda.ID equals vendaProduto.VendaID
            join produto in _virtualDatabase.ProdutosForaPeriodo
            on vendaProduto.ProdutoID equals produto.ID
            select (venda, vendaProduto, produto)
            into x
            group x by getPeriodo(x.venda.Emissao) into g
            let Campo5 = g.Select(x => x.produto.Campo5ID).Distinct().Count()
            select new { Periodo = g.Key, Campo5 }
        ).ToDictionary(x => x.Periodo, x => (object)x.Campo5);
    }

    /// <summary>
    /// Reads Vendas and VendasProduto without any date bound, so every sale they hold is grouped.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
    {
        return
        (
            from venda in _virtualDatabase.Vendas
            join vendaProduto in _virtualDatabase.VendasProduto
            on venda.ID equals vendaProduto.VendaID
            join produto in _virtualDatabase.ProdutosForaPeriodo
            on vendaProduto.ProdutoID equals produto.ID
            select (venda, vendaProduto, produto)
            into x
            group x by getPeriodo(x.venda.Emissao) into g
            let Campo5 = g.Select(x => x.produto.Campo5ID).Distinct().Count()
            select new { Periodo = g.Key, Campo5 }
        ).ToDictionary(x => x.Periodo, x => (object)x.Campo5);
    }

    public string GetAjudaTotal(double total)
    {
        // Only a total of exactly 1 is singular; 0 and 1.5 both take the plural name.
        var nomeNumero = total != 1 ? NomePlural : NomeSingular;
        return $"Houve vendas de {FormatoTotal(total)} {nomeNumero.ToLower()} no período.";
    }

    public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
    {
        var nomeNumero = total != 1 ? NomePlural : NomeSingular;
        return $"Há vendas de {FormatoMedia(total)} {nomeNumero.ToLower()} por {nomePeriodo}, em média.";
    }

    public string GetAjudaMediaPorCliente(double total)
    {
        var nomeNumero = total != 1 ? NomePlural : NomeSingular;
        return $"Cada cliente compra, em média, {FormatoMedia(total)} {nomeNumero.ToLower()}.";
    }
}
