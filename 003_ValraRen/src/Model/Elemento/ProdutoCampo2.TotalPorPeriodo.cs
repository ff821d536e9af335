/*
 * Counts, for each period, how many distinct Campo2ID values appear among the products sold, and
 * builds Portuguese help sentences for totals and averages. The three count variants differ only
 * in where the sales come from. Each joins sales to their items by sale ID, then joins the items
 * to ProdutosForaPeriodo by product ID. It groups the Campo2IDs by the period that the caller's
 * getPeriodo returns for each emission date, and stores each distinct count boxed as object. The
 * inner joins drop sales that have no items and items whose product is not found.
 */
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Database = ValraRen.VirtualDatabase.DataModel.Database;

namespace ValraRen.Model.Elemento;

using System;
using System.Collections.Generic;
using System.Linq;

public partial class ProdutoCampo2 : IElemento, IElementoFiltro
{
    /// <summary>
    /// Reads the out-of-period sale lists and keeps only emission dates from dataInicial to
    /// dataFinal inclusive. Example: if products with Campo2ID 5, 5 and 7 are sold in March, the
    /// March key maps to 2.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal) =>
        (from a in _virtualDatabase.VendasForaPeriodo.Join(_virtualDatabase.VendasProdutoForaPeriodo, venda => venda.ID, vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto })
                .Join(_virtualDatabase.ProdutosForaPeriodo, a => a.vendaProduto.ProdutoID, produto => produto.ID,
                    (a, produto) => new { a, produto })
            where a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal
            group a.produto.Campo2ID by getPeriodo(a.a.venda.Emissao)
            into g select new
        {
            Periodo = g.Key,
            Campo2 = g.Distinct().Count()
        }).ToDictionary(x => x.Periodo, x => (object)x.Campo2);

    /// <summary>
    /// Counts over the sales and items the caller passes in, with no date filter, while products
    /// still come from ProdutosForaPeriodo.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos) =>
        (from a in vendas.Join(vendasProdutos, venda => venda.ID, vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto })
                .Join(_virtualDatabase.ProdutosForaPeriodo, a => a.vendaProduto.ProdutoID, produto => produto.ID,
                    (a, produto) => new { a, produto })
            group a.produto.Campo2ID by getPeriodo(a.a.venda.Emissao)
            into g select new
        {
            Periodo = g.Key,
            Campo2 = g.Distinct().Count()
        }).ToDictionary(x => x.Periodo, x => (object)x.Campo2);

    /// <summary>
    /// Reads the in-period Vendas and VendasProduto without a date filter; a period with no
    /// matching sale gets no key.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo) =>
        (from a in _virtualDatabase.Vendas.Join(_virtualDatabase.VendasProduto, venda => venda.ID, vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto })
                .Join(_virtualDatabase.ProdutosForaPeriodo, a => a.vendaProduto.ProdutoID, produto => produto.ID,
                    (a, produto) => new { a, produto })
            group a.produto.Campo2ID by getPeriodo(a.a.venda.Emissao)
            into g select new
        {
            Periodo = g.Key,
            Campo2 = g.Distinct().Count()
        }).ToDictionary(x => x.Periodo, x => (object)x.Campo2);

    /// <summary>
    /// The plural name is used for any total other than exactly 1, including 0 and fractions such
    /// as 1.5.
    /// </summary>
    public string GetAjudaTotal(double total) =>
        $"Houve vendas de {FormatoTotal(total)} {(total != 1 ? NomePlural : NomeSingular).ToLower()} no período.";

    /// <summary>
    /// Formats with FormatoMedia rather than FormatoTotal and inserts nomePeriodo unchanged after
    /// "por".
    /// </summary>
    public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo) =>
        $"Há vendas de {FormatoMedia(total)} {(total != 1 ? NomePlural : NomeSingular).ToLower()} por {nomePeriodo}, em média.";

    public string GetAjudaMediaPorCliente(double total) =>
        $"Cada cliente compra, em média, {FormatoMedia(total)} {(total != 1 ? NomePlural : NomeSingular).ToLower()}.";
}
