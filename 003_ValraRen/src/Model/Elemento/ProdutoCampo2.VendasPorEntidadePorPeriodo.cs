/*
 * Maps each ProdutoCampo2 to the sales of the products whose Campo2ID points at it. It joins
 * ProdutoCampo2 to products, then products to sale lines by product ID, then sale lines to sales
 * by VendaID. Both sales overloads use this same inner-join chain and grouping and differ only in
 * where their sources come from. Because the joins are inner, an entity with no matching sales
 * gets no key in the result. A sale with several matching lines appears once per line.
 */
using ValraRen.VirtualDatabase;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento
{
	public partial class ProdutoCampo2 : IElemento, IElementoFiltro
	{

		#region VENDAS

		public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
		{
			// When todasAsVendas is false, all four sources switch to their ForaPeriodo
			// collections together, so the joined sets come from the same choice.
			var produtosCampos2 = todasAsVendas ? _virtualDatabase.TodosProdutosCampos2 : _virtualDatabase.ProdutosCampos2ForaPeriodo;
			var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;
			var produtosJoined = produtosCampos2.Join(produtos, ProdutoCampo2 => ProdutoCampo2.ID, produto => produto.Campo2ID, (ProdutoCampo2, produto) => new { ProdutoCampo2, produto });
			var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
			var vendasProdutosJoined = produtosJoined.Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new {a, vendaProduto });
			var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
			// Both bounds are inclusive, so equal start and end dates keep only the sales issued
			// on that single day.
			var vendasFiltradas = vendasProdutosJoined.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new {a, venda}).Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal);
			return vendasFiltradas.GroupBy(a => a.a.a.ProdutoCampo2, a => a.venda)
						 .Select(g => new { ProdutoCampo2 = g.Key, Vendas = g.Select(x => x) })
						 .ToDictionary(x => (Entidade)x.ProdutoCampo2, x => x.Vendas);
		}

		/// <summary>
		/// Joins the caller's sales and sale lines against the full product tables and applies no
		/// date filter.
		/// </summary>
		public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
		{
			return _virtualDatabase.TodosProdutosCampos2.Join(_virtualDatabase.TodosProdutos, ProdutoCampo2 => ProdutoCampo2.ID, produto => produto.Campo2ID, (ProdutoCampo2, produto) => new { ProdutoCampo2, produto }).Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto }).Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda})
				   .GroupBy(a => a.a.a.ProdutoCampo2, a => a.venda)
				   .Select(g => new { ProdutoCampo2 = g.Key, Vendas = g.Select(x => x) })
				   .ToDictionary(x => (Entidade)x.ProdutoCampo2, x => x.Vendas);
		}

		#endregion VENDAS

		#region CLIENTES

		public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
		{
			return GetClientesPorEntidade(false);
		}

		#endregion CLIENTES
	}
}
