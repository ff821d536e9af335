using ValraRen.VirtualDatabase.DataModel;
using ValraRen.VirtualDatabase.Services;
using Cyreren.Helpers.Datas;

namespace ValraRen.Model.Elemento;

/// <summary>
/// Opções de consulta no banco de dados.
/// </summary>
public class ConsultaBancoOptions {

	/// <summary>
	/// Todas as vendas do banco de dados.
	/// </summary>
	public bool TodasAsVendas { get; set; }

	/// <summary>
	/// Todo o período do banco de dados.
	/// </summary>
	public bool TodoOPeriodo { get; set; }

	/// <summary>
	/// Desconsidera as vendas devolvidas.
	/// </summary>
	public bool DesconsiderarDevolucoes { get; set; }

	/// <summary>
	/// Período de consulta.
	/// </summary>
	public Periodo? Periodo { get; set; }

	/// <summary>
	/// Recupera a tabela informada. os componentes de domínio são os componentes com código numérico e são coerentes uns com os outros apenas no mesmo Database em flag, alguns componentes de domínio não são compatíveis entre Database, exemplo: produto não é compatível entre bancos de origens diferentes por causa da utilização do ID do Produto como CodigoProduto.
	/// </summary>
	/// <typeparam name="T">O tipo da entidade de acordo com a consulta smp a entidade passada.</typeparam>
	/// <exception cref="ArgumentNullException"></exception>
	/// <exception cref="Exception"></exception>
	public IEnumerable<T> GetTabela<T>(Database database) where T : Entidade {
		ArgumentNullException.ThrowIfNull(database);

		// T needs a public parameterless constructor; an instance is made only to read its Tipo.
		T entidade = (T?)Activator.CreateInstance(typeof(T))
			?? throw new Exception("Tipo não instanciável");

		// Vendedor and Fornecedor are refused before any table lookup.
		if (entidade.Tipo == Cyreren.Services.Model.eTipo.Vendedor || entidade.Tipo == Cyreren.Services.Model.eTipo.Fornecedor)
			throw new Exception("Tipo não suportado");

		var tabelas = EntidadeFactory.GetTabelas(entidade.Tipo, database);

		if (TodasAsVendas) return (IEnumerable<T>)tabelas.TabelaTodosElementos;
		// A Periodo alone also switches to the out-of-period table, so a set range is applied over
		// that table rather than the default one.
		if (TodoOPeriodo || Periodo != null) return (IEnumerable<T>)tabelas.TabelaForaDePeriodo;

		return (IEnumerable<T>)tabelas.Tabela;
	}

	/// <summary>
	/// Tabela de venda no geral baseado nas regras informadas.
	/// </summary>
	public IEnumerable<Venda> GetTabelaVendas(Database database) {

		IEnumerable<Venda> vendas = TodasAsVendas ? database.TodasVendas
			: TodoOPeriodo || Periodo != null ? database.VendasForaPeriodo
			: database.Vendas;

		if (DesconsiderarDevolucoes)
			vendas = vendas.Where(venda => !venda.Devolucao);

		// Both ends of the range are inclusive, comparing Emissao directly with Inicial and Final.
		if (Periodo != null)
			vendas = vendas.Where(venda => venda.Emissao >= Periodo.Inicial && venda.Emissao <= Periodo.Final);

		return vendas;
	}

	/// <summary>
	/// Tabelas de Venda e VendaProduto no geral baseado nas regras informadas.
	/// </summary>
	public (IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProduto) GetTabelasVendasEVendasProdutos(Database database) {
		var vendas = GetTabelaVendas(database);

		var vendasProduto = (TodasAsVendas ? database.TodasVendasProduto
							: TodoOPeriodo || Periodo != null ? database.VendasProdutoForaPeriodo
							: database.VendasProduto);

		// GroupBy keys on the Venda instance, so rows are grouped by reference equality unless
		// Venda overrides Equals.
		var vendaxVendasProduto = vendas
			.Join(vendasProduto, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
			.GroupBy(a => a.venda, a => a.vendaProduto)
			.Select(g => new { Venda = g.Key, VendasProdutos = g });

		if (DesconsiderarDevolucoes)
			vendaxVendasProduto = vendaxVendasProduto.Where(venda => !venda.Venda.Devolucao);

		if (Periodo != null)
			vendaxVendasProduto = vendaxVendasProduto.Where(venda => venda.Venda.Emissao >= Periodo.Inicial && venda.Venda.Emissao <= Periodo.Final);

		// Both sequences are lazy and rerun the join each time they are enumerated; a sale with no
		// matching VendaProduto row drops out of both, so the sales returned can be fewer than
		// GetTabelaVendas gives.
		return (vendaxVendasProduto.Select(venda => venda.Venda), vendaxVendasProduto.SelectMany(venda => venda.VendasProdutos));
	}
}
