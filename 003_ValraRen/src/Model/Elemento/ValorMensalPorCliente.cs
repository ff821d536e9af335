/*
 * Supplies a currency-valued KPI for the average monthly amount each customer buys, with its
 * display name, icon, colour, currency formatting and totals. All arithmetic is delegated to
 * CalculadoraKPI.ValorMensalPorCliente. The class only decides which sales and sale items to pass
 * in, and how to group them: the whole database, an inclusive date range, caller-supplied lists,
 * per entity from a filter element, or per period from a caller's date-to-period mapping. Sale
 * items are always paired with their sale through VendaProduto.VendaID matching Venda.ID.
 */
using LiveChartsCore;
using LiveChartsCore.SkiaSharpView;
using VirtualDB = ValraRen.VirtualDatabase.DataModel;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Model.Elemento;

public class ValorMensalPorCliente(VirtualDB.Database virtualDatabase) : IElemento, IElementoNumerico
{
	/// <summary>
	/// Shared by every computation below; the constructor stores it unchanged.
	/// </summary>
	private readonly VirtualDB.Database _virtualDatabase = virtualDatabase;

	public eTipoSelecao TipoElemento => eTipoSelecao.ValorMensalPorCliente;
	public eTipo? TipoBanco => null;
	public string NomeSingular => "Valor mensal por cliente";
	public string NomePlural => "Valor mensal por cliente";

	public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeValorMensalPorCliente");
	public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorValorMensalPorCliente");

	public bool PermiteHistorico => false;
	public bool PermiteFiltroDados => false;

	/// <summary>
	/// "C" formats as currency in the current culture, so the symbol and separators follow the
	/// machine's settings.
	/// </summary>
	public Func<double, string> FormatoTotal => valor => valor.ToString("C");
	public Func<double, string> FormatoMedia => valor => valor.ToString("C");
	public Type Type => typeof(decimal);

	public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Dinheiro;
	public bool RankingInvertido => false;
	public eCategoriaElemento CategoriaElemento => eCategoriaElemento.KPIClientes;

	/// <summary>
	/// The null-conditional makes a null database report no access instead of throwing.
	/// </summary>
	public bool PossuiAcesso => _virtualDatabase?.PossuiValor == true;

	public string Descricao => "Valor médio que cada cliente compra mensalmente";
	public string Sigla => NomePlural;

	/// <summary>
	/// The calculator's result is cast to double because the element interface works in doubles.
	/// </summary>
	public double GetTotal() => (double)CalculadoraKPI.ValorMensalPorCliente(_virtualDatabase);
	/// <summary>
	/// Passing false means only the default Vendas set is used, not TodasVendas.
	/// </summary>
	public double GetTotal(DateOnly dataInicial, DateOnly dataFinal) => GetTotal(dataInicial, dataFinal, false);
	public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasVendas) => (double)CalculadoraKPI.ValorMensalPorCliente(_virtualDatabase, dataInicial, dataFinal, todasVendas);

	public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos) => (double)CalculadoraKPI.ValorMensalPorCliente(vendas, vendasProdutos);

	public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento) => GetTotalPorEntidade(elemento, false);
	public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
	{
		// Each item row from the filter query is paired with its sale, taken from TodasVendas when
		// todasAsVendas is set and otherwise from Vendas. Rows are then grouped by entity.
		// Distinct keeps a sale with, say, three matching items from reaching the calculator three
		// times. Entities with no matched sale are absent from the result rather than present with
		// zero.
		var resultado = elemento.GetQueryVendasProdutos(todasAsVendas).Join(
			!todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas,
			query => query.vendaProduto.VendaID,
			venda => venda.ID,
			(query, venda) => new { query, venda }
		)
		.GroupBy(a => a.query.entidade, a => new { vendaProduto = a.query.vendaProduto, venda = a.venda })
		.Select(g => new
		{
			Elemento = g.Key,
			ValorMedioMes = CalculadoraKPI.ValorMensalPorCliente(
				g.Select(x => x.venda).Distinct(),
				g.Select(x => x.vendaProduto)
			)
		})
		.ToDictionary(x => x.Elemento, x => (object)x.ValorMedioMes);

		return resultado;
	}

	public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal) => GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
	public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
	{
		// This is the same flow, but sales come from VendasForaPeriodo or TodasVendas and are kept
		// only when Emissao falls within dataInicial to dataFinal, both ends inclusive.
		var resultado = elemento.GetQueryVendasProdutos(dataInicial, dataFinal, todasAsVendas).Join(
			!todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas,
			query => query.vendaProduto.VendaID,
			venda => venda.ID,
			(query, venda) => new { query, venda }
		)
		.Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
		.GroupBy(a => a.query.entidade, a => new { vendaProduto = a.query.vendaProduto, venda = a.venda })
		.Select(g => new
		{
			Elemento = g.Key,
			ValorMedioClienteMes = CalculadoraKPI.ValorMensalPorCliente(
				g.Select(x => x.venda).Distinct(),
				g.Select(x => x.vendaProduto)
			)
		})
		.ToDictionary(x => x.Elemento, x => (object)x.ValorMedioClienteMes);

		return resultado;
	}

	public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
	{
		// The supplied vendas list serves both to build the filter query and to resolve each
		// item's sale, so items whose sale is not in that list are dropped.
		var resultado = elemento.GetQueryVendasProdutos(vendas, vendasProdutos).Join(
			vendas,
			query => query.vendaProduto.VendaID,
			venda => venda.ID,
			(query, venda) => new { query, venda }
		)
		.GroupBy(a => a.query.entidade, a => new { vendaProduto = a.query.vendaProduto, venda = a.venda })
		.Select(g => new
		{
			Elemento = g.Key,
			ValorMedioMes = CalculadoraKPI.ValorMensalPorCliente(
				g.Select(x => x.venda).Distinct(),
				g.Select(x => x.vendaProduto)
			)
		})
		.ToDictionary(x => x.Elemento, x => (object)x.ValorMedioMes);

		return resultado;
	}

	public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
	{
		// The inner join keeps only sales that have items. Each row is bucketed by the period
		// returned for its sale's Emissao, so all items of one sale land in the same period. Only
		// periods that receive rows appear as keys.
		var resultado = _virtualDatabase.Vendas.Join(
			_virtualDatabase.VendasProduto,
			venda => venda.ID,
			vendaProduto => vendaProduto.VendaID,
			(venda, vendaProduto) => new { venda, vendaProduto }
		)
		.GroupBy(a => getPeriodo(a.venda.Emissao), a => new { vendaProduto = a.vendaProduto, venda = a.venda })
		.Select(g => new
		{
			Periodo = g.Key,
			ValorMedio = CalculadoraKPI.ValorMensalPorCliente(
				g.Select(x => x.venda),
				g.Select(x => x.vendaProduto)
			)
		})
		.ToDictionary(x => x.Periodo, x => (object)x.ValorMedio);

		return resultado;
	}

	public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
	{
		// The ForaPeriodo collections are joined, then trimmed to the inclusive date range before
		// grouping. A getPeriodo that maps several days to one period merges them into a single
		// entry.
		var resultado = _virtualDatabase.VendasForaPeriodo.Join(
			_virtualDatabase.VendasProdutoForaPeriodo,
			venda => venda.ID,
			vendaProduto => vendaProduto.VendaID,
			(venda, vendaProduto) => new { venda, vendaProduto }
		)
		.Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
		.GroupBy(a => getPeriodo(a.venda.Emissao), a => new { vendaProduto = a.vendaProduto, venda = a.venda })
		.Select(g => new
		{
			Periodo = g.Key,
			ValorMedio = CalculadoraKPI.ValorMensalPorCliente(
				g.Select(x => x.venda),
				g.Select(x => x.vendaProduto)
			)
		})
		.ToDictionary(x => x.Periodo, x => (object)x.ValorMedio);

		return resultado;
	}

	public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
	{
		// This follows the same period grouping as the unfiltered overload but over the caller's
		// lists. No date filter is applied.
		var resultado = vendas.Join(
			vendasProdutos,
			venda => venda.ID,
			vendaProduto => vendaProduto.VendaID,
			(venda, vendaProduto) => new { venda, vendaProduto }
		)
		.GroupBy(a => getPeriodo(a.venda.Emissao), a => new { vendaProduto = a.vendaProduto, venda = a.venda })
		.Select(g => new
		{
			Periodo = g.Key,
			ValorMedio = CalculadoraKPI.ValorMensalPorCliente(
				g.Select(x => x.venda),
				g.Select(x => x.vendaProduto)
			)
		})
		.ToDictionary(x => x.Periodo, x => (object)x.ValorMedio);

		return resultado;
	}

	/// <summary>
	/// The sentence uses FormatoTotal, so the value shows as currency.
	/// </summary>
	public string GetAjudaTotal(double total) => "Cada cliente já comprou, em média, " + FormatoTotal(total) + ".";
	public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo) => "";
	public string GetAjudaMediaPorCliente(double total) => "";
}
