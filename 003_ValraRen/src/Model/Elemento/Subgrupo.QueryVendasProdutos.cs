/*
 * Counts, for each entity, how many distinct subgroups its product sales touch, and yields
 * subgroup and sale-line pairs. Both counting overloads join subgroups to products on SubgrupoID.
 * They pair the result with the filter element's own entity and sale-line pairs and keep rows
 * whose product IDs match. They then group by the filter's entity. The todasAsVendas flag switches
 * between the default data sets and the complete ones.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento {
	public partial class Subgrupo : IElemento, IElementoFiltro {
		public Dictionary<VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) {
			// When todasAsVendas is false this uses the ForaPeriodo sets, not the Subgrupos and
			// Produtos sets that GetQueryVendasProdutos uses.
			var subgrupos = !todasAsVendas ? _virtualDatabase.SubgruposForaPeriodo : _virtualDatabase.TodosSubgrupos;
			var produtos = !todasAsVendas ? _virtualDatabase.ProdutosForaPeriodo : _virtualDatabase.TodosProdutos;

			// The nested from pairs every subgroup-product row with every filter pair before the
			// where keeps matches, so the work grows with the product of both sizes.
			return (from x in subgrupos.Join(produtos, subgrupo => subgrupo.ID, produto => produto.SubgrupoID, (subgrupo, produto) => new { subgrupo, produto })
						from entidade in elemento.GetQueryVendasProdutos(dataInicial, dataFinal, todasAsVendas)
						where x.produto.ID == entidade.vendaProduto.ProdutoID
						group x.subgrupo by entidade.entidade into g
						select new {
							// Entities with no matching sale line get no key in the result.
							Elemento = g.Key,
							Subgrupos = g.Select(x => x.ID).Distinct().Count()
						})
						.ToDictionary(x => x.Elemento, x => (object)x.Subgrupos);
		}

		public Dictionary<VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<VirtualDatabase.DataModel.Venda> vendas, IEnumerable<VirtualDatabase.DataModel.VendaProduto> vendasProdutos) {
			// Unlike the date overload, this one always reads the ForaPeriodo sets.
			return (from x in _virtualDatabase.SubgruposForaPeriodo.Join(_virtualDatabase.ProdutosForaPeriodo, subgrupo => subgrupo.ID, produto => produto.SubgrupoID, (subgrupo, produto) => new { subgrupo, produto })
						from entidade in elemento.GetQueryVendasProdutos(vendas, vendasProdutos)
						where x.produto.ID == entidade.vendaProduto.ProdutoID
						group x.subgrupo by entidade.entidade into g
						select new {
							Elemento = g.Key,
							Subgrupos = g.Select(x => x.ID).Distinct().Count()
						})
						.ToDictionary(x => x.Elemento, x => (object)x.Subgrupos);
		}

		public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos() {
			return GetQueryVendasProdutos(false);
		}

		public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas) {
			var subgruposQuery = !todasAsVendas ? _virtualDatabase.Subgrupos : _virtualDatabase.TodosSubgrupos;
			var produtosQuery = !todasAsVendas ? _virtualDatabase.Produtos : _virtualDatabase.TodosProdutos;

			var subgruposEProdutosQuery = subgruposQuery.Join(produtosQuery, subgrupo => subgrupo.ID, produto => produto.SubgrupoID, (subgrupo, produto) => new { subgrupo, produto });

			var vendasProdutosQuery = !todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;

			// Each sale line of a joined product yields one pair, with the subgroup typed as
			// Entidade.
			return subgruposEProdutosQuery.Join(vendasProdutosQuery, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => ((Entidade)a.subgrupo, vendaProduto));
		}

		public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal) {
			// Passes false, so the default data sets apply.
			return GetQueryVendasProdutos(dataInicial, dataFinal, false);
		}
	}
}
