/*
 * Builds the single column series of the sales evolution chart from the evolucao collection and
 * installs it on cartesianChart. MontarGrafico runs on the UI dispatcher and calls
 * ParametrosGrafico first. It then wraps each entry in a GraficoItem that holds its current,
 * previous and prior-year periods plus two evolution values, and wires the pointer handlers before
 * assigning Series. GraficoItem is the model each column point carries, and the tooltip reads it
 * back.
 */
using Autofac;
using ClosedXML.Excel;
using LiveChartsCore;
using LiveChartsCore.Defaults;
using LiveChartsCore.Drawing;
using LiveChartsCore.Kernel;
using LiveChartsCore.Kernel.Events;
using LiveChartsCore.Measure;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Painting;
using Microsoft.Win32;
using ValraRen.Services;
using ValraRen.VirtualDatabase;
using Cyreren.Services;
using SkiaSharp;
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ValraRen.Views.Modulos.Historico.EvolucaoVendas
{
    /// <summary>
    /// Evolução de Vendas View
    /// </summary>
    public partial class EvolucaoVendasView : UserControl, IModulo, IDisposable, INotifyPropertyChanged
    {
        /// <summary>
        /// Tipo Exibição
        /// </summary>
        enum eTipoExibicao
        {
            GraficoERelatorio,
            Grafico,
            Relatorio
        }

        private void MontarGrafico()
        {
            // Invoke is synchronous, so a caller on another thread waits until the chart is
            // rebuilt, and the chart control and application resources are touched only on the UI
            // thread.
            Dispatcher.Invoke(() =>
            {
                ParametrosGrafico();

                // The choice is made on every label call: with ExibirRotuloComUnidade set, values
                // use the view's unit format, otherwise Cores.Formatar.
                Func<double, string> formatter = (double value) => ExibirRotuloComUnidade ? visao.FormatoValor(value) : Cores.Formatar(value);

                // Each point gets two evolutions from CalcularEvolucao on the Valor fields:
                // current against previous period, and current against the period a year earlier.
                // Fill runs top to bottom from CorPadrao to CorPadraoLight, and both resources
                // must resolve to SolidColorBrush, since their string form is parsed into an
                // SKColor.
                ColumnSeries<GraficoItem> serie = new ColumnSeries<GraficoItem>
                {
                    Name = "Valor",
                    Values = evolucao.Select(item => new GraficoItem(item.PeriodoAtual, item.PeriodoAnterior, item.PeriodoAnoAnterior, CalcularEvolucao(item.PeriodoAtual.Valor, item.PeriodoAnterior.Valor), CalcularEvolucao(item.PeriodoAtual.Valor, item.PeriodoAnoAnterior.Valor))).ToArray(),
                    Padding = 1,
                    MaxBarWidth = 400,
                    Fill = new LinearGradientPaint(new SKColor[] {SKColor.Parse((Application.Current.TryFindResource("CorPadrao") as SolidColorBrush).ToString()),
                SKColor.Parse((Application.Current.TryFindResource("CorPadraoLight") as SolidColorBrush).ToString())}, new SKPoint(0, 0), new SKPoint(0, 1)),
                    TooltipLabelFormatter = (value) =>
                    {
                        // The text lists the period evolution and then the year evolution, with a
                        // newline only after the first; when both are null the tooltip text is
                        // empty.
                        string texto = "";
                        EvolucaoValor evolucaoPeriodo = value.Model.EvolucaoPeriodo as EvolucaoValor;

                        EvolucaoValor evolucaoAno = value.Model.EvolucaoAno as EvolucaoValor;

                        if (evolucaoPeriodo is not null)
                        {
                            texto += $"{evolucaoPeriodo.Texto}\n";
                        }
                        if (evolucaoAno is not null)
                        {
                            texto += $"{evolucaoAno.Texto}";
                        }

                        return texto;
                    },
                    DataLabelsFormatter = (value) => formatter(value.PrimaryValue),
                    IgnoresBarPosition = true,
                    ZIndex = 1
                };

                // The handlers are attached to the new series built on each call.
                serie.DataPointerDown += ColumnSeries_DataPointerDown;
                serie.PointMeasured += ColumnSeries_PointMeasured;
                serie.ChartPointPointerHover += ColumnSeries_DataPointerHover;
                serie.ChartPointPointerHoverLost += ColumnSeries_ChartPointPointerHoverLost;

                // Assigning a new array replaces any earlier series, so the chart shows exactly
                // one series after each call.
                cartesianChart.Series = new LiveChartsCore.ISeries[]
                {
                    serie
                };

            });
        }
    }

    /// <summary>
    /// Gráfico Item
    /// </summary>
    public class GraficoItem
    {
        /// <summary>
        /// These are the current, previous and prior-year period values kept on each column point.
        /// </summary>
        public PeriodoValor PeriodoAtual { get; set; }
        public PeriodoValor PeriodoAnterior { get; set; }
        public PeriodoValor PeriodoAnoAnterior { get; set; }

        /// <summary>
        /// These are the evolution against the previous period and against the prior year; the
        /// tooltip skips either one when it is null.
        /// </summary>
        public EvolucaoValor EvolucaoPeriodo { get; set; }
        public EvolucaoValor EvolucaoAno { get; set; }

        public GraficoItem(PeriodoValor periodoAtual, PeriodoValor periodoAnterior, PeriodoValor periodoAnoAnterior, EvolucaoValor evolucaoPeriodo, EvolucaoValor evolucaoAno)
        {
            this.PeriodoAtual = periodoAtual;
            this.PeriodoAnterior = periodoAnterior;
            this.PeriodoAnoAnterior = periodoAnoAnterior;
            this.EvolucaoPeriodo = evolucaoPeriodo;
            this.EvolucaoAno = evolucaoAno;
        }
    }
}
