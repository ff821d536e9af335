/*
 * Builds the chart's forecast column. It takes the last point of the evolucao series, asks
 * PrevisaoServices for a predicted value, stores that value on grafico.Previsao, and wraps it in a
 * dashed, unfilled stacked column series. If a precondition fails or any exception is thrown, the
 * method returns null, so callers must treat null as "no forecast to draw".
 */
using Autofac;
using LiveChartsCore;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Painting;
using LiveChartsCore.SkiaSharpView.Painting.Effects;
using Microsoft.Web.WebView2.Core;
using ValraRen.Views.Controls.Metas.VendedorCard;
using ValraRen.Models;
using ValraRen.Models.Cadastros;
using ValraRen.Models.Filtros;
using ValraRen.Services;
using ValraRen.Shared;
using ValraRen.PowerBI;
using ValraRen.PowerBI.ViewModels.PowerBi;
using ValraRen.Principal;
using ValraRen.DataBase;
using ValraRen.VirtualDatabase;
using ValraRen.Services.Cadastros;
using ValraRen.Services.Models;
using ValraRen.Views.Controls.General.PeriodoCalendario;
using ValraRen.Views.Controls.Item;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Toasts;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Enums;
using Cyreren.Services.Database;
using SkiaSharp;
using System;
using System.Threading.Tasks;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data.Common;
using System.Linq;
using System.Net.Http;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Cyreren.Helpers.Extensions.DateOnlyExtensions;


namespace ValraRen.Views.Modulos.Historico.EvolucaoVendas
{
    /// <summary>
    /// Interaction logic for EvolucaoVendasView.xaml
    /// </summary>
    public partial class EvolucaoVendasView : UserControl, IModulo, IDisposable, INotifyPropertyChanged
    {
        #region Grafico Totais Helpers

        private async Task<StackedColumnSeries<decimal?>?> CreateForecastSeriesAsync()
        {
            try
            {
                // The dash length and the stroke width both derive from this value. With 2, the
                // dash intervals are {6, 6}, so a 2-pixel line alternates 6 pixels drawn and 6
                // pixels skipped.
                int dashSize = 2;

                var dashEffect = new DashEffect(new float[] { 3 * dashSize, 3 * dashSize });

                if (evolucao == null) return null;

                // Only the keys of this map are consulted below. They act as the list of period
                // types that support a forecast.
                var fimDoPeriodo = new Dictionary<eTipoSelecao, Func<DateOnly, DateOnly>>
                {
                    { eTipoSelecao.Mes,       (DateOnly data) => data.UltimoDiaDoMes() },
                    { eTipoSelecao.Bimestre,  (DateOnly data) => Bimestre.GetBimestre(data).Final },
                    { eTipoSelecao.Trimestre, (DateOnly data) => Trimestre.GetTrimestre(data).Final},
                    { eTipoSelecao.Semestre,  (DateOnly data) => Semestre.GetSemestre(data).Final},
                    { eTipoSelecao.Ano,       (DateOnly data) => data.UltimoDiaDoAno()},
                };

                // Any period type other than Mes, Bimestre, Trimestre, Semestre or Ano yields no
                // forecast series.
                if (!fimDoPeriodo.ContainsKey(grafico.TipoPeriodo)) return null;

                // On an empty evolucao list, Last() throws InvalidOperationException, which the
                // catch turns into a null result.
                var ultimo = evolucao.Last();

                var forecastResult = await PrevisaoServices.GetPrevisaoAsync(
                    ultimo.Periodo,
                    (decimal)(ultimo.Valor),
                    grafico.ElementoValor,
                    grafico.VirtualDatabase);

                // This is assigned before the HasValue check below. A forecast from an earlier
                // call is therefore overwritten even when the service now returns none.
                grafico.Previsao = forecastResult.Item1;

                var data = evolucao.Take(evolucao.Count - 1).Select(x => Convert.ToDouble((decimal)x.Valor)).ToList();
                if (forecastResult.Item1.HasValue)
                {
                    data.Add(Convert.ToDouble((object)forecastResult.Item1));
                }

                SKColor corDeFundo = GetEchartsBackgroundColor();

                // grafico.Previsao is known to have a value past this point. The IsVisible
                // condition then depends only on TipoGrafico being Total.
                if (!grafico.Previsao.HasValue) return null;

                // With ZIndex 2 and IgnoresBarPosition, the outline is drawn over the columns in
                // the same slot instead of beside them. The values come from
                // CreatePaddedPrevisaoValues, sized by the count of evolucao points.
                return new StackedColumnSeries<decimal?>
                {
                    Name = "Previsão",
                    Values = CreatePaddedPrevisaoValues(grafico.Previsao, evolucao.Count),
                    Fill = null,
                    Stroke = new SolidColorPaint
                    {
                        Color = corDeFundo,
                        StrokeCap = SKStrokeCap.Round,
                        StrokeThickness = dashSize,
                        PathEffect = dashEffect
                    },
                    ZIndex = 2,
                    Padding = 1,
                    MaxBarWidth = 400,
                    IgnoresBarPosition = true,
                    IsVisible = grafico.Previsao != null && grafico.TipoGrafico == eTipoGrafico.Total,
                    TooltipLabelFormatter = (value) => "Previsão",
                    DataLabelsFormatter = new Func<LiveChartsCore.Kernel.ChartPoint<decimal?, LiveChartsCore.SkiaSharpView.Drawing.Geometries.RoundedRectangleGeometry, LiveChartsCore.SkiaSharpView.Drawing.Geometries.LabelGeometry>, string>(formatter)
                };
            }
            catch
            {
                // Every failure, including the awaited service call, ends here with no series
                // rather than propagating to the chart builder.
                return null;
            }
        }

        #endregion
    }
}
