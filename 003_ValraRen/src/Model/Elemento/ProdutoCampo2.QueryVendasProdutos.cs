/*
 * Links Campo2 records to sale lines through the products that reference them. Each total query
 * joins Campo2 rows to products on Campo2ID. It then joins those products to the sale lines
 * yielded by another filter element and counts distinct Campo2 IDs for each of that element's
 * entities. GetQueryVendasProdutos gives the reverse view, pairing each Campo2, cast to Entidade,
 * with its sale lines.
 */
using System;
using System.Collections.Generic;
using System.Linq;


namespace ValraRen.Model.Elemento
{
	public partial class ProdutoCampo2 : IElemento, IElementoFiltro
	{			
		/// <summary>
		/// Maps each entity from elemento's sale lines to the number of distinct Campo2 IDs behind
		/// the products it sold. For example, lines for products in Campo2 5, 5 and 7 give 2.
		/// Entities with no matching lines are absent rather than zero, and counts are boxed as
		/// Object.
		/// </summary>
		public Dictionary<VirtualDatabase.DataModel.Entidade, Object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
		{
			var produtosCampos2 = !todasAsVendas ? _virtualDatabase.ProdutosCampos2ForaPeriodo : _virtualDatabase.TodosProdutosCampos2;
			var produtos = !todasAsVendas ? _virtualDatabase.ProdutosForaPeriodo : _virtualDatabase.TodosProdutos;
			
			return (from x in (  from produtoCampo2 in produtosCampos2
								join produto in produtos on produtoCampo2.ID equals produto.Campo2ID 
								select new { ProdutoCampo2 = produtoCampo2, produto = produto })
				   join entidade in elemento.GetQueryVendasProdutos(dataInicial,dataFinal, todasAsVendas) on x.produto.ID equals entidade.Item2.ProdutoID 
					select new {entidade = entidade, cwv = x })
						.GroupBy(a => a.entidade.Item1, a => a.cwv.ProdutoCampo2)
							.Select(g => new { Key = g.Key, ProdutosCampos2 = g.Select(x => x.ID).Distinct().Count() })
								.ToDictionary(x => x.Key, x => (Object)x.ProdutosCampos2);
		}

		/// <summary>
		/// Counts the same way as the date overload, but the sale lines come from the given vendas
		/// and vendasProdutos. The Campo2 and product sides always use the ForaPeriodo collections.
		/// </summary>
		public Dictionary<VirtualDatabase.DataModel.Entidade, Object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<VirtualDatabase.DataModel.Venda> vendas, IEnumerable < VirtualDatabase.DataModel.VendaProduto > vendasProdutos)
		{
			return (from x in (from produtoCampo2 in _virtualDatabase.ProdutosCampos2ForaPeriodo
								join produto in _virtualDatabase.ProdutosForaPeriodo on produtoCampo2.ID equals produto.Campo2ID
								select new { ProdutoCampo2 = produtoCampo2, produto = produto })
				   join entidade in elemento.GetQueryVendasProdutos(vendas, vendasProdutos) on x.produto.ID equals entidade.Item2.ProdutoID
				   select new { entidade = entidade, cwv = x })
						.GroupBy(a => a.entidade.Item1, a => a.cwv.ProdutoCampo2)
							.Select(g => new { Key = g.Key, ProdutosCampos2 = g.Select(x => x.ID).Distinct().Count() })
								.ToDictionary(x => x.Key, x => (Object)x.ProdutosCampos2);
		}

		public IEnumerable<(VirtualDatabase.DataModel.Entidade entidade, VirtualDatabase.DataModel.VendaProduto vendaProduto)> GetQueryVendasProdutos() => GetQueryVendasProdutos(false);

		public IEnumerable<(VirtualDatabase.DataModel.Entidade entidade, VirtualDatabase.DataModel.VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
		{
			var produtosCampos2 = !todasAsVendas ? _virtualDatabase.ProdutosCampos2 : _virtualDatabase.TodosProdutosCampos2;
			var produtos = !todasAsVendas ? _virtualDatabase.Produtos : _virtualDatabase.TodosProdutos;
			
			var produtosCampos2Produtos = from produtoCampo2 in produtosCampos2 join produto in produtos on produtoCampo2.ID equals produto.Campo2ID 
											select new { ProdutoCampo2 = produtoCampo2, produto = produto };
			
			var queryVendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;			
			
			return from x in produtosCampos2Produtos join vendaProduto in queryVendasProdutos on x.produto.ID equals vendaProduto.ProdutoID
				select ((VirtualDatabase.DataModel.Entidade)x.ProdutoCampo2, vendaProduto);            
		}

		/// <summary>
		/// Passes the dates on with todasAsVendas set to false.
		/// </summary>
		public IEnumerable<(VirtualDatabase.DataModel.Entidade entidade, VirtualDatabase.DataModel.VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal) => GetQueryVendasProdutos(dataInicial, dataFinal, false);        
	}
}
