/*
 * Counts, for each period, how many distinct Campo4ID values appear among the products sold, and
 * builds help sentences that describe such totals. Each count overload inner-joins sales to sale
 * items by sale ID, then items to products by product ID, groups the rows by the period that
 * getPeriodo returns for the sale's Emissao date, and boxes each count as object. A sale with no
 * items, or an item whose product is missing from ProdutosForaPeriodo, adds nothing, and a period
 * with no matching rows gets no key.
 */
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo4 : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Keeps only sales whose Emissao lies between dataInicial and dataFinal, both ends
        /// included. For example, if a month has three items whose products have Campo4ID values 5,
        /// 5 and 7, that month maps to 2.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(System.Func<System.DateOnly, Periodo> getPeriodo, System.DateOnly dataInicial, System.DateOnly dataFinal)
        {
            return _virtualDatabase.VendasForaPeriodo
                .Join(
                    _virtualDatabase.VendasProdutoForaPeriodo,
                    venda => venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto })
                .Join(
                    _virtualDatabase.ProdutosForaPeriodo,
                    a => a.vendaProduto.ProdutoID,
                    produto => produto.ID,
                    (a, produto) => new { a, produto })
                .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
                .GroupBy(
                    a => getPeriodo(a.a.venda.Emissao),
                    a => a.produto.Campo4ID)
                .Select(g => new { Periodo = g.Key, Campo4 = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => (object)x.Campo4);
        }

        /// <summary>
        /// Uses the sales and items that the caller passes in, with no date filter, but still
        /// matches products against ProdutosForaPeriodo.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(System.Func<System.DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        {
            return vendas
                .Join(
                    vendasProdutos,
                    venda => venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto })
                .Join(
                    _virtualDatabase.ProdutosForaPeriodo,
                    a => a.vendaProduto.ProdutoID,
                    produto => produto.ID,
                    (a, produto) => new { a, produto })
                .GroupBy(
                    a => getPeriodo(a.a.venda.Emissao),
                    a => a.produto.Campo4ID)
                .Select(g => new { Periodo = g.Key, Campo4 = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => (object)x.Campo4);
        }

        /// <summary>
        /// Draws sales and items from Vendas and VendasProduto, while products still come from
        /// ProdutosForaPeriodo.
        /// </summary>
        public Dictionary<Periodo, object> GetTotalPorPeriodo(System.Func<System.DateOnly, Periodo> getPeriodo)
        {
            return _virtualDatabase.Vendas
                .Join(
                    _virtualDatabase.VendasProduto,
                    venda => venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => new { venda, vendaProduto })
                .Join(
                    _virtualDatabase.ProdutosForaPeriodo,
                    a => a.vendaProduto.ProdutoID,
                    produto => produto.ID,
                    (a, produto) => new { a, produto })
                .GroupBy(
                    a => getPeriodo(a.a.venda.Emissao),
                    a => a.produto.Campo4ID)
                .Select(g => new { Periodo = g.Key, Campo4 = g.Distinct().Count() })
                .ToDictionary(x => x.Periodo, x => (object)x.Campo4);
        }

        /// <summary>
        /// Any total other than exactly 1 takes the plural name, so 0 and 2.5 are plural and only 1
        /// is singular.
        /// </summary>
        public string GetAjudaTotal(double total)
        {
            string nomeMedida = (total != 1 ? NomePlural : NomeSingular);

            return $"Houve vendas de {FormatoTotal(total)} {nomeMedida.ToLower()} no período.";
        }

        /// <summary>
        /// nomePeriodo goes into the sentence as given.
        /// </summary>
        public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        {
            string nomeMedida = (total != 1 ? NomePlural : NomeSingular);

            return $"Há vendas de {FormatoMedia(total)} {nomeMedida.ToLower()} por {nomePeriodo}, em média.";
        }

        /// <summary>
        /// The unit name is lowercased when it is chosen and again inside the sentence.
        /// </summary>
        public string GetAjudaMediaPorCliente(double total)
        {
            string nomeMedida = (total != 1 ? NomePlural : NomeSingular).ToLower();

            return $"Cada cliente compra, em média, {FormatoMedia(total)} {nomeMedida.ToLower()}.";
        }
    }
}
