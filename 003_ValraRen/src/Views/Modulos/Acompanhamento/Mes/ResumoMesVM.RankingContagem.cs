/*
 * Builds a ranking of counted values for one Tipo from a collection of VendaProduto records. It
 * delegates to the five-argument overload with fixed choices: the type's DescricaoSingular as the
 * label, a new entity from EntidadeFactory keyed by TipoColuna, and each record's Valor as the
 * amount.
 */
#region

using LiveChartsCore;
using LiveChartsCore.Defaults;
using LiveChartsCore.Drawing;
using LiveChartsCore.Kernel.Sketches;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.VisualElements;
using ValraRen.Controls.Charts.RankingChart;
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.VirtualDatabase.Model;
using ValraRen.VirtualDatabase.Services;
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using SkiaSharp;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using Indicador = ValraRen.VirtualDatabase.Model.EntidadeVendaProduto;
using RC = System.Windows.Application;

#endregion

namespace ValraRen.Views.Modulos.Acompanhamento.Mes;

public partial class ResumoMesVM : INotifyPropertyChanged
{
	// Métodos auxiliares simples

	private ContagemValores<Tipo> ObterRankingPorTipoEntidade(IReadOnlyCollection<VendaProduto> vendasProdutos,
		                                                          Tipo tipo)
	{
		// The amount taken from each record is its Valor exactly as stored, with no conversion or
		// weighting.
		var funcaoCalculoValor = new Func<VendaProduto, decimal>(vp => vp.Valor);

		// How labels, entity instances and amounts are combined into the ranking is decided by the
		// overload.
		return this.ObterRankingPorTipoEntidade(vendasProdutos, tipo, t => t.DescricaoSingular,
			t => EntidadeFactory.GetNovaInstanciaDeEntidade(t.TipoColuna), funcaoCalculoValor);
	}
}
