/*
 * Groups sales by the ProdutoCampo4 record of the products they contain, and returns a dictionary
 * keyed by that record as an Entidade. Each overload uses the same join chain: ProdutoCampo4 to
 * Produto by Campo4ID, Produto to VendaProduto by ProdutoID, and VendaProduto to Venda by VendaID.
 * They differ only in where the tables come from, either a ConsultaBancoOptions or a flag that
 * picks the regular or the Todas collections of _virtualDatabase.
 */
using System.Collections.Concurrent;
using System.Linq;
using ValraRen.VirtualDatabase;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class ProdutoCampo4 : IElemento, IElementoFiltro
{
	/// <summary>
	/// Tables come from options, and every join is inner, so a ProdutoCampo4 with no product or no
	/// sale gets no key.
	/// </summary>
	public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
	{
		var (vendas, vendasProduto) = options.GetTabelasVendasEVendasProdutos(_virtualDatabase);
		var produtos = options.GetTabela<VirtualDatabase.DataModel.Produto>(_virtualDatabase);

		return options.GetTabela<VirtualDatabase.DataModel.ProdutoCampo4>(_virtualDatabase)
			.Join(produtos, produtoCampo4 => produtoCampo4.ID, produto => produto.Campo4ID,
				(produtoCampo4, produto) => new { produtoCampo4, produto })
			.Join(vendasProduto, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID,
				(a, vendaProduto) => new { a, vendaProduto })
			.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID,
				(a, venda) => new { a, venda })
			.GroupBy(t => t.a.a.produtoCampo4, t => t.venda)
			.Select(g => new
			{
				ProdutoCampo4 = g.Key,
				Vendas = g.Select(x => x)
			})
			.ToDictionary(x => (Entidade)x.ProdutoCampo4, x => x.Vendas);
	}
	
	public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
	{
		return GetVendasPorEntidade(false);
	}
	
	public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
	{
		// False reads the regular collections and true reads the Todas ones, and the same choice
		// is made for all four tables.
		var produtosCampos4 = !todasAsVendas ? _virtualDatabase.ProdutosCampos4 : _virtualDatabase.TodosProdutosCampos4;
		var produtos = !todasAsVendas ? _virtualDatabase.Produtos : _virtualDatabase.TodosProdutos;
		
		var produtoCampo4Produto = produtosCampos4
			.Join(produtos, produtoCampo4 => produtoCampo4.ID, produto => produto.Campo4ID,
				(produtoCampo4, produto) => new { produtoCampo4, produto });
		var vendasProduto = !todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;
		var produtoCampo4ProdutoVendaProduto = produtoCampo4Produto
			.Join(vendasProduto, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID,
				(a, vendaProduto) => new { a, vendaProduto });
		
		var vendas = !todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas;
		
		return produtoCampo4ProdutoVendaProduto
			.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID,
				(a, venda) => new { a, venda })
			.GroupBy(t => t.a.a.produtoCampo4, t => t.venda)
			.Select(g => new
			{
				ProdutoCampo4 = g.Key,
				Vendas = g.Select(x => x)
			})
			.ToDictionary(x => (Entidade)x.ProdutoCampo4, x => x.Vendas);
	}

	/// <summary>
	/// Delegates with todasAsVendas set to false.
	/// </summary>
	public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
	{
		return GetVendasPorEntidade(dataInicial, dataFinal, false);
	}
}
