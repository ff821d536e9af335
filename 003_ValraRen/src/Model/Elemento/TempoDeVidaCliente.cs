/*
 * Exposes the average customer lifetime, in days from a customer's first sale to their last, as a
 * numeric KPI element. Every figure is computed by CalculadoraKPI. The element supplies only the
 * sales to measure: all database sales, a date range, caller lists, or the per-entity sale groups
 * that another filter element returns. No per-period breakdown is produced.
 */
using Cyreren.Helpers.Datas;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using System.Windows.Media;
using System.Windows;
using System.Collections.Generic;
using System;
using ValraRen.Services;
using Cyreren.Services.Model;
using System.Linq;

namespace ValraRen.Model.Elemento
{
	public class TempoDeVidaCliente : IElemento, IElementoNumerico
	{
		#region Serviços
		/// <summary>
		/// This is the in-memory database that supplies the sales for the parameterless total and
		/// the date-range total.
		/// </summary>
		private readonly ValraRen.VirtualDatabase.DataModel.Database _virtualDatabase;
		#endregion

		#region Propriedades
		public eTipoSelecao TipoElemento => eTipoSelecao.TempoDeVidaCliente;
		public eTipo? TipoBanco => null;
		public string NomeSingular => "Tempo de vida de cliente";
		public string NomePlural => "Tempo de vida de cliente";
		public string Sigla => "Tempo de vida";
		public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeTempoDeVidaCliente");
		public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeTempoDeVidaCliente");
		public bool PermiteHistorico => false;
		public bool PermiteFiltroDados => false;

		/// <summary>
		/// N0 rounds to whole days using the current culture's separators, so 12.6 gives "13 dias".
		/// Only a value of exactly 1 takes the singular "1 dia".
		/// </summary>
		public Func<double, string> FormatoTotal => value => value != 1 ? $"{value:N0} dias" : "1 dia";
		/// <summary>
		/// This keeps two decimals, so 12.345 shows as 12.35 days with the culture's decimal mark.
		/// As with the total, only exactly 1 is singular.
		/// </summary>
		public Func<double, string> FormatoMedia => value => value != 1 ? $"{value:N2} dias" : "1 dia";
		#endregion

		#region IElemento
		public Type Type => typeof(int);
		public bool RankingInvertido => false;
		public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;
		public eCategoriaElemento CategoriaElemento => eCategoriaElemento.KPIClientes;
		public bool PossuiAcesso => true;
		public string Descricao => "Tempo médio, em dias, entre a primeira e última venda de cada cliente";
		#endregion

		public TempoDeVidaCliente(ValraRen.VirtualDatabase.DataModel.Database virtualDatabase)
		{
			_virtualDatabase = virtualDatabase;
		}

		#region IElementoNumerico
		/// <summary>
		/// The total covers every sale in the database, with no date limit. The calculator's result
		/// is cast to double to satisfy the interface.
		/// </summary>
		public double GetTotal() => (double)CalculadoraKPI.TempoDeVidaMedioPorCliente(_virtualDatabase.Vendas);
		public double GetTotal(DateOnly dataInicial, DateOnly dataFinal) => GetTotal(dataInicial, dataFinal, false);
		/// <summary>
		/// The whole database and both dates go to the calculator, which does its own range
		/// selection.
		/// </summary>
		public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasVendas) => CalculadoraKPI.TempoDeVidaMedioPorCliente(_virtualDatabase, dataInicial, dataFinal);
		public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos) => (double)CalculadoraKPI.TempoDeVidaMedioPorCliente(vendas);
		#endregion

		#region IElementoFiltro
		public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento) => GetTotalPorEntidade(elemento, false);
		/// <summary>
		/// The other element splits the sales into one group per entity. Each group's average
		/// lifetime becomes that entity's value, boxed as object for the shared dictionary type.
		/// </summary>
		public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas) => (from x in elemento.GetVendasPorEntidade(todasAsVendas)
																												   select new
																												   {
																													   Elemento = x.Key,
																													   TempoDeVida = CalculadoraKPI.TempoDeVidaMedioPorCliente(x.Value)
																												   }).ToDictionary(x => x.Elemento, object (x) => x.TempoDeVida);

		public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal) => GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
		/// <summary>
		/// This works the same way as the unbounded version, except the other element limits each
		/// entity's sales to the date range before the average is taken.
		/// </summary>
		public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => (from x in elemento.GetVendasPorEntidade(dataInicial, dataFinal, todasAsVendas)
																																							 select new
																																							 {
																																								 Elemento = x.Key,
																																								 TempoDeVida = CalculadoraKPI.TempoDeVidaMedioPorCliente(x.Value)
																																							 }).ToDictionary(x => x.Elemento, object (x) => x.TempoDeVida);

		/// <summary>
		/// Here the caller's sales and items are grouped by the other element, so the entities come
		/// only from the data passed in.
		/// </summary>
		public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => (from x in elemento.GetVendasPorEntidade(vendas, vendasProdutos)
																																									 select new
																																									 {
																																										 Elemento = x.Key,
																																										 TempoDeVida = CalculadoraKPI.TempoDeVidaMedioPorCliente(x.Value)
																																									 }).ToDictionary(x => x.Elemento, object (x) => x.TempoDeVida);

		/// <summary>
		/// Null is returned rather than an empty dictionary, so callers must check for null before
		/// reading.
		/// </summary>
		public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
		{
			return null;
		}
		public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
		{
			return null;
		}
		public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
		{
			return null;
		}

		/// <summary>
		/// The total is formatted through FormatoTotal, so the text shows whole days.
		/// </summary>
		public string GetAjudaTotal(double total) => $"Cada cliente realizou compras, em média, por {FormatoTotal(total)}.";
		public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo) => $"";
		public string GetAjudaMediaPorCliente(double total) => $"";
		#endregion
	}
}
