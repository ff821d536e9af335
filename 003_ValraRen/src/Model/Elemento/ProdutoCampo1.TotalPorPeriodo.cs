/*
 * Counts how many distinct Campo1ID values appear among sold products in each period, and builds
 * Portuguese help sentences about such totals. Each GetTotalPorPeriodo overload joins sales to
 * sale lines on VendaID and then to products on ProdutoID, groups by the period that getPeriodo
 * returns for the sale's Emissao date, and maps each period to its count boxed as object. The
 * overloads differ only in their data source. The GetAjuda methods choose between NomeSingular and
 * NomePlural from the total.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Cyreren.Helpers.Datas;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo1 : IElemento, IElementoFiltro
    {
        #region Totais
        /// <summary>
        /// The joins are inner joins, so sale lines without a matching product are dropped. Periods
        /// with no sales get no key rather than a zero.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        {
            return (from a in _virtualDatabase.Vendas.Join(_virtualDatabase.VendasProduto, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto }).Join(_virtualDatabase.Produtos, a => a.vendaProduto.ProdutoID, produto => produto.ID, (a, produto) => new { a, produto })
                    group a by getPeriodo(a.a.venda.Emissao) into g
                    select new
                    {
                        // Distinct counts each Campo1ID once per period. For example, lines with
                        // Campo1ID 5, 5 and 7 give 2.
                        Campo1 = g.Select(a => a.produto.Campo1ID).Distinct().Count(),
                        Periodo = g.Key
                    } into x
                    select x).ToDictionary(x => x.Periodo, object (x) => x.Campo1);
        }
        #endregion

        #region Totais, entre datas inicial e final
        /// <summary>
        /// Reads the ForaPeriodo collections instead of the default ones, keeping only sales dated
        /// from dataInicial to dataFinal, both ends included.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        {
            return (from a in _virtualDatabase.VendasForaPeriodo.Join(_virtualDatabase.VendasProdutoForaPeriodo, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto }).Join(_virtualDatabase.ProdutosForaPeriodo, a => a.vendaProduto.ProdutoID, produto => produto.ID, (a, produto) => new { a, produto })
                    where a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal
                    group a by getPeriodo(a.a.venda.Emissao) into g
                    select new
                    {
                        Campo1 = g.Select(a => a.produto.Campo1ID).Distinct().Count(),
                        Periodo = g.Key
                    } into x
                    select x).ToDictionary(x => x.Periodo, object (x) => x.Campo1);
        }
        #endregion

        /// <summary>
        /// Uses the caller's sales and sale-line lists, but always looks products up in
        /// ProdutosForaPeriodo.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<ValraRen.VirtualDatabase.DataModel.Venda> vendas, List<ValraRen.VirtualDatabase.DataModel.VendaProduto> vendasProdutos)
        {
            return (from a in vendas.Join(vendasProdutos, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto }).Join(_virtualDatabase.ProdutosForaPeriodo, a => a.vendaProduto.ProdutoID, produto => produto.ID, (a, produto) => new { a, produto })
                    group a by getPeriodo(a.a.venda.Emissao) into g
                    select new
                    {
                        Campo1 = g.Select(a => a.produto.Campo1ID).Distinct().Count(),
                        Periodo = g.Key
                    } into x
                    select x).ToDictionary(x => x.Periodo, object (x) => x.Campo1);
        }

        public string GetAjudaTotal(double total)
        {
            // Only an exact total of 1.0 takes the singular name, so 0 and 1.5 both use the
            // plural.
            string nome = ((total == 1.0) ? NomeSingular : NomePlural);
            return $"Houve vendas de {FormatoTotal(total)} {nome.ToLower()} no período.";
        }

        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            string nome = ((total == 1.0) ? NomeSingular : NomePlural);
            return $"Há vendas de {FormatoMedia(total)} {nome.ToLower()} por {nomePeriodo}, em média.";
        }

        public string GetAjudaMediaPorCliente(double total)
        {
            string nome = ((total == 1.0) ? NomeSingular : NomePlural).ToLower();
            return $"Cada cliente compra, em média, {FormatoMedia(total)} {nome.ToLower()}.";
        }
    }
}
