/*
 * Builds the LiveCharts series for the weekly summary's two charts and handles clicks on the
 * weekly sales chart. The week chart overlays three series: columns for the selected week's sales,
 * a line for the previous week and a line for the 12-month average. The top-clients chart is a
 * single horizontal bar series. The series take their values from collection fields shared with
 * the rest of the partial class. A click on a week column opens a sales report tab for that day
 * through the AdicionarAba event.
 */
using LiveChartsCore;
using LiveChartsCore.Kernel;
using LiveChartsCore.Kernel.Sketches;
using LiveChartsCore.Measure;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Drawing.Geometries;
using LiveChartsCore.SkiaSharpView.Painting;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas;
using ValraRen.Views.Pagina;
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using SkiaSharp;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;

namespace ValraRen.Views.Modulos.Acompanhamento.Semana
{
    public partial class ResumoSemanaVM : INotifyPropertyChanged
    {
        private ISeries?[] GetSeriesVendasSemana()
        {
            // The fill colour is read from the application resource "CorPadrao", whose string form
            // must be something SKColor.Parse accepts. WPF's FindResource throws if the key is
            // missing.
            var columnSeriesVendasSemana = new ColumnSeries<decimal>
            {
                Name = "Semana",
                Values = _seriesVendasSemana,
                Fill = new SolidColorPaint(SKColor.Parse(Application.Current.FindResource("CorPadrao").ToString()), 1),
                ZIndex = 2,
                YToolTipLabelFormatter = value => $"Semana selecionada",
                DataLabelsFormatter = value => value.Coordinate.PrimaryValue.ToString("C"),
                Padding = 30,
                MaxBarWidth = double.PositiveInfinity
            };

            // Only the column series gets the click handler, so clicking points on the two lines
            // does nothing.
            columnSeriesVendasSemana.DataPointerDown += ColumnSeriesSemana_DataPointerDown;

            // The lines use ZIndex 3 and the columns use 2, so the lines are drawn over the bars.
            // All labels use the "C" currency format of the current culture.
            return new ISeries[]
            {
                columnSeriesVendasSemana,
                new LineSeries<decimal>
                {
                    Name ="Semana anterior",
                    Values = _seriesVendasSemanaAnterior,
                    Fill = null,
                    Stroke = new SolidColorPaint(SKColor.Parse("#F2BD45"), 4),
                    GeometrySize = 6,
                    GeometryStroke = new SolidColorPaint(SKColor.Parse("#F2BD45"), 4),
                    LineSmoothness = .2,
                    ZIndex = 3,
                    YToolTipLabelFormatter = value => $"Semana anterior",
                    DataLabelsFormatter = value=>value.Coordinate.PrimaryValue.ToString("C"),
                },
                new LineSeries<decimal>
                {
                    Name ="Média dos 12 últimos meses",
                    Values = _seriesVendasSemanaMediaAno,
                    Fill = null,
                    Stroke = new SolidColorPaint(SKColor.Parse("#FF667C"), 4),
                    GeometrySize = 6,
                    GeometryStroke = new SolidColorPaint(SKColor.Parse("#FF667C"), 4),
                    LineSmoothness = .2,
                    ZIndex = 3,
                    YToolTipLabelFormatter = value => $"Média dos últimos 12 meses",
                    DataLabelsFormatter = value => value.Coordinate.PrimaryValue.ToString("C"),
                }
            };
        }

        private void ColumnSeriesSemana_DataPointerDown(IChartView chart, IEnumerable<ChartPoint<decimal, RoundedRectangleGeometry, LabelGeometry>> points)
        {
            try
            {
                // This exits early when the click hit no point, or when the week or its sales
                // values are not set yet.
                if (!points.Any() || Semana == null || _seriesVendasSemana == null)
                {

                    return;
                }
                else
                {
                    // The secondary (X) coordinate is the column index, which is the day offset
                    // from the start of the week. For example, clicking the third column gives 2,
                    // so the selected day is Semana.Inicial plus 2 days.
                    int dia = Convert.ToInt32(points.First().Coordinate.SecondaryValue);
                    // Days with zero sales do not open a report.
                    if (_seriesVendasSemana[dia] == 0)
                    {
                        return;
                    }
                    Periodo diaSelecionado = Semana.Inicial.AddDays(dia).ToPeriodo();
                    var configuracoes = new ConfiguracoesRelatorioVendas(eTipoSelecao.Pedido);
                    // The report page gets a new list holding the current filters, plus the single
                    // day as its period.
                    var view = new PaginaView(eModulo.RelatorioVendas, configuracoes, _virtualDatabase.Filtros.ToList(), diaSelecionado);
                    AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(view));
                }
            }
            catch (Exception ex)
            {
                // Any failure while opening the report is logged, and the click is then ignored
                // instead of propagating to the chart.
                Serilog.Log.Error(ex, "[Resumo da semana]: Erro ao clicar no gráfico");
            }
        }

        private ISeries?[] GetSeriesMaioresClientes()
        {
            
            // A single row series draws one horizontal bar per value in _seriesMaioresClientes.
            // Its currency labels sit at the top of each bar and are painted with the
            // "DinheiroPositivo" resource colour.
            return new ISeries?[]
            {
                new RowSeries<decimal>
                {
                    Values = _seriesMaioresClientes,
                    Name = $"Cliente",
                    Stroke= null,
                    YToolTipLabelFormatter =value => value.Coordinate.PrimaryValue.ToString("C"),
                    DataLabelsFormatter = value => value.Coordinate.PrimaryValue.ToString("C"),
                    DataLabelsPaint = new SolidColorPaint(SKColor.Parse(Application.Current.FindResource("DinheiroPositivo").ToString())),
                    DataLabelsSize = 11,
                    DataLabelsPosition = DataLabelsPosition.Top,
                    Fill = new SolidColorPaint(SKColor.Parse(Application.Current.FindResource("CorPadrao").ToString())),
                }
            }.ToArray();
        }
    }
}
