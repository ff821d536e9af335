/*
 * Groups sales by product Campo5 entity by chaining inner joins from ProdutoCampo5 to Produto (on
 * Campo5ID), then to VendaProduto (on ProdutoID), then to Venda (on VendaID). Each overload then
 * groups the sales under their ProdutoCampo5, cast to Entidade. The overloads differ only in where
 * the tables come from: the options object, or a flag that picks between the full and the default
 * collections.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class ProdutoCampo5 : IElemento, IElementoFiltro
{
	public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
	{
		(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> produtosDasVendas) = options.GetTabelasVendasEVendasProdutos(_virtualDatabase);
		IEnumerable<VirtualDatabase.DataModel.Produto> produtos = options.GetTabela<VirtualDatabase.DataModel.Produto>(_virtualDatabase);
		// Because the joins are inner, a Campo5 with no sold products gets no key. A sale appears
		// once per matching VendaProduto row, so a sale with two products of the same Campo5 is
		// listed twice under that key.
		return options.GetTabela<ValraRen.VirtualDatabase.DataModel.ProdutoCampo5>(_virtualDatabase).Join(produtos, (ValraRen.VirtualDatabase.DataModel.ProdutoCampo5 produtoCampo5) => produtoCampo5.ID, (VirtualDatabase.DataModel.Produto produto) => produto.Campo5ID, (ValraRen.VirtualDatabase.DataModel.ProdutoCampo5 produtoCampo5, VirtualDatabase.DataModel.Produto produto) => new
		{
			produtoCampo5,
			produto
		}).Join(produtosDasVendas, (a) => a.produto.ID, (VendaProduto vendaProduto) => vendaProduto.ProdutoID, (a, vendaProduto) => new
		{
			a,
			vendaProduto
		}).Join(vendas, (a) => a.vendaProduto.VendaID, (Venda venda) => venda.ID, (a, venda) => new
		{
			a,
			venda
		})
			.GroupBy((a) => a.a.a.produtoCampo5, a => a.venda).ToDictionary(g => (Entidade)g.Key, g => g.Select(x => x));
	}

	public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade() => GetVendasPorEntidade(false);

	public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
	{
		var equipamento = from produtoCampo5 in (todasAsVendas ? _virtualDatabase.TodosProdutosCampos5 : _virtualDatabase.ProdutosCampos5)
						  join produto in (todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos) on produtoCampo5.ID equals produto.Campo5ID
						  select new
						  {
							  produtoCampo5,
							  produto
						  };
		var equipamentoVendaProduto = from a in equipamento
									  join vendaProduto in (todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto) on a.produto.ID equals vendaProduto.ProdutoID
									  select new
									  {
										  a,
										  vendaProduto
									  };
		var equipamentoVendaProdutoVenda = from a in equipamentoVendaProduto
										   join venda in (todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas) on a.vendaProduto.VendaID equals venda.ID
										   select new
										   {
											   a,
											   venda
										   };
		return (from a in equipamentoVendaProdutoVenda
				group a.venda by a.a.a.produtoCampo5 into g
				select new
				{
					ProdutoCampo5 = g.Key,
					Vendas = from x in g
							 select x
				}).ToDictionary(x => (Entidade)x.ProdutoCampo5, x => x.Vendas);
	}

	/// <summary>
	/// Forwards to the overload that takes a third argument, with false.
	/// </summary>
	public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal) => GetVendasPorEntidade(dataInicial, dataFinal, false);
}
