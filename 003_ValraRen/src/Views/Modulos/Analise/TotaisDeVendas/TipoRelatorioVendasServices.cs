/*
 * Turns the report type picked in a selection popup into a newly built sales report view, returned
 * through the IRelatorioVendas interface so callers can use any report the same way. The factory
 * method looks only at the chosen value. It passes the same virtual database and export flag to
 * every constructor it calls. A value with no matching arm raises an ArgumentException instead of
 * returning null, so callers never receive an empty report. The class holds no state, so no setup
 * or call order is required before using it.
 */
using PopupSelecao = ValraRen.Views.Controls.PopupSelecao;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas.Visualizacoes;
using Cyreren.Services.Model;
using System;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas
{
	/// <summary>
	/// Because the class is static and stores nothing between calls, each call builds a separate
	/// report instance, and two reports never share view state through this factory.
	/// </summary>
	public static class TipoRelatorioVendasServices
	{
		/// <summary>
		/// The method does not check virtualDatabase or permiteExportar; it hands both to the
		/// chosen constructor exactly as received, so any handling of a null database is left to
		/// that constructor. For example, Trimestre produces a RelatorioVendasPeriodo built with
		/// the database, the flag and Trimestre itself, while Marca produces a
		/// RelatorioVendasDetalhe built with eTipo.Marca. The discard arm catches any eTipoSelecao
		/// value not listed here, such as a member added to the enum later or an integer cast to
		/// the enum outside its defined members. In that case the method throws an
		/// ArgumentException whose parameter name is tipoRelatorio, so a new popup option fails at
		/// once until it gets its own arm here.
		/// </summary>
		public static IRelatorioVendas GetRelatorioFromTipoRelatorio(PopupSelecao.eTipoSelecao tipoRelatorio, Database virtualDatabase, bool permiteExportar)
		{
			// Day, client, grouped client branches, city, order, order item and product each get
			// their own view class. All other period choices share RelatorioVendasPeriodo, which
			// receives the same popup value it was picked with. The remaining groupings share
			// RelatorioVendasDetalhe, which is told which eTipo to group by. The popup value and
			// the eTipo have the same name, so a rename on either side has to be
			// checked here. The order
			// of the arms does not change the result, because each one matches a single distinct
			// value and only the discard arm catches the rest.
			return tipoRelatorio switch
			{
				PopupSelecao.eTipoSelecao.Dia => new RelatorioVendasPeriodoDia(virtualDatabase, permiteExportar),
				PopupSelecao.eTipoSelecao.Semana => new RelatorioVendasPeriodo(virtualDatabase, permiteExportar, PopupSelecao.eTipoSelecao.Semana),
				PopupSelecao.eTipoSelecao.Mes => new RelatorioVendasPeriodo(virtualDatabase, permiteExportar, PopupSelecao.eTipoSelecao.Mes),
				PopupSelecao.eTipoSelecao.Ano => new RelatorioVendasPeriodo(virtualDatabase, permiteExportar, PopupSelecao.eTipoSelecao.Ano),
				PopupSelecao.eTipoSelecao.Semestre => new RelatorioVendasPeriodo(virtualDatabase, permiteExportar, PopupSelecao.eTipoSelecao.Semestre),
				PopupSelecao.eTipoSelecao.Trimestre => new RelatorioVendasPeriodo(virtualDatabase, permiteExportar, PopupSelecao.eTipoSelecao.Trimestre),
				PopupSelecao.eTipoSelecao.Bimestre => new RelatorioVendasPeriodo(virtualDatabase, permiteExportar, PopupSelecao.eTipoSelecao.Bimestre),
				PopupSelecao.eTipoSelecao.Cliente => new RelatorioVendasCliente(virtualDatabase, permiteExportar),
				PopupSelecao.eTipoSelecao.ClienteFiliaisAgrupadas => new RelatorioVendasClienteFiliaisAgrupadas(virtualDatabase, permiteExportar),
				PopupSelecao.eTipoSelecao.Cidade => new RelatorioVendasCidade(virtualDatabase, permiteExportar),
				PopupSelecao.eTipoSelecao.Estado => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.Estado),
				PopupSelecao.eTipoSelecao.ClienteCampo1 => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.ClienteCampo1),
				PopupSelecao.eTipoSelecao.ClienteCampo2 => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.ClienteCampo2),
				PopupSelecao.eTipoSelecao.ClienteCampo3 => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.ClienteCampo3),
				PopupSelecao.eTipoSelecao.ClienteCampo4 => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.ClienteCampo4),
				PopupSelecao.eTipoSelecao.ClienteCampo5 => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.ClienteCampo5),
				PopupSelecao.eTipoSelecao.Pedido => new RelatorioVendasNota(virtualDatabase, permiteExportar),
				PopupSelecao.eTipoSelecao.ItemDePedido => new RelatorioVendasNotaItem(virtualDatabase, permiteExportar),
				PopupSelecao.eTipoSelecao.Filial => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.Filial),
				PopupSelecao.eTipoSelecao.Regiao => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.Regiao),
				PopupSelecao.eTipoSelecao.Gerente => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.Gerente),
				PopupSelecao.eTipoSelecao.Representante => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.Representante),
				PopupSelecao.eTipoSelecao.Canal => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.Canal),
				PopupSelecao.eTipoSelecao.Segmento => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.Segmento),
				PopupSelecao.eTipoSelecao.Coringa => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.Coringa),
				PopupSelecao.eTipoSelecao.VendaCampo1 => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.VendaCampo1),
				PopupSelecao.eTipoSelecao.VendaCampo2 => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.VendaCampo2),
				PopupSelecao.eTipoSelecao.VendaCampo3 => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.VendaCampo3),
				PopupSelecao.eTipoSelecao.VendaCampo4 => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.VendaCampo4),
				PopupSelecao.eTipoSelecao.VendaCampo5 => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.VendaCampo5),
				PopupSelecao.eTipoSelecao.Produto => new RelatorioVendasProduto(virtualDatabase, permiteExportar),
				PopupSelecao.eTipoSelecao.Marca => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.Marca),
				PopupSelecao.eTipoSelecao.Linha => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.Linha),
				PopupSelecao.eTipoSelecao.Grupo => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.Grupo),
				PopupSelecao.eTipoSelecao.Subgrupo => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.Subgrupo),
				PopupSelecao.eTipoSelecao.ProdutoCampo1 => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.ProdutoCampo1),
				PopupSelecao.eTipoSelecao.ProdutoCampo2 => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.ProdutoCampo2),
				PopupSelecao.eTipoSelecao.ProdutoCampo3 => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.ProdutoCampo3),
				PopupSelecao.eTipoSelecao.ProdutoCampo4 => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.ProdutoCampo4),
				PopupSelecao.eTipoSelecao.ProdutoCampo5 => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.ProdutoCampo5),
				PopupSelecao.eTipoSelecao.TipoOperacao => new RelatorioVendasDetalhe(virtualDatabase, permiteExportar, eTipo.TipoOperacao),
				_ => throw new ArgumentException("Tipo de relatório não suportado", nameof(tipoRelatorio)),
			};
		}
	}
}
