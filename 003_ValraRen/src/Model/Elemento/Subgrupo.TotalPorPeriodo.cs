/*
 * Counts, per period, how many distinct product subgroups appear in sales, and builds Portuguese
 * help sentences around such figures. Both period overloads join sales to their items by sale ID
 * and the items to products by product ID, then group each product's subgroup ID under the period
 * that the caller's function returns for the sale's issue date. The product list always comes from
 * the in-memory database.
 */
using Cyreren.Helpers.Datas;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using System.Windows;
using System.Collections.Generic;
using System;
using ValraRen.Services;
using Cyreren.Services.Model;
using System.Linq;
using System.Windows.Controls;

namespace ValraRen.Model.Elemento
{
	public partial class Subgrupo : IElemento, IElementoFiltro
	{
		#region IElementoFiltro
		public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
		{
			// Inner joins drop sales without items and items whose product is not found. The date
			// bounds are inclusive. Periods with no matching sale are absent from the result
			// rather than holding zero.
			return (from a in _virtualDatabase.VendasForaPeriodo.Join(_virtualDatabase.VendasProdutoForaPeriodo, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto }).Join(_virtualDatabase.ProdutosForaPeriodo, a => a.vendaProduto.ProdutoID, produto => produto.ID, (a, produto) => new { a, produto }).Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
							group a.produto.SubgrupoID by getPeriodo(a.a.venda.Emissao) into g
							select new
							{
								// Items in subgroups 3, 3 and 7 in one period give a count of 2.
								// Grouping already makes each period key unique, so ToDictionary
								// cannot meet a duplicate key.
								Periodo = g.Key,
								Subgrupos = g.Distinct().Count()
							}).ToDictionary(x => x.Periodo, object (x) => x.Subgrupos);
		}
		public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
		{
			// No date filter is applied here, so every sale passed in counts.
			return (from a in vendas.Join(vendasProdutos, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto }).Join(_virtualDatabase.ProdutosForaPeriodo, a => a.vendaProduto.ProdutoID, produto => produto.ID, (a, produto) => new { a, produto })
							group a.produto.SubgrupoID by getPeriodo(a.a.venda.Emissao) into g
							select new
							{
								Periodo = g.Key,
								Subgrupos = g.Distinct().Count()
							}).ToDictionary(x => x.Periodo, object (x) => x.Subgrupos);
		}
		/// <summary>
		/// The singular name is used only when the total is exactly 1. The chosen name is
		/// lowercased to fit mid-sentence.
		/// </summary>
		public string GetAjudaTotal(double total) => $"Houve vendas de {FormatoTotal(total)} {(total == 1 ? NomeSingular : NomePlural).ToLower()} no período.";
		public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo) => $"Há vendas de {FormatoMedia(total)} {(total == 1 ? NomeSingular : NomePlural).ToLower()} por {nomePeriodo}, em média.";
		public string GetAjudaMediaPorCliente(double total) => $"Cada cliente compra, em média, de {FormatoMedia(total)} {(total == 1 ? NomeSingular : NomePlural).ToLower()}.";
		#endregion
	}
}
