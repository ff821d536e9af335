/*
 * Builds the LiveCharts axes and line series for the monthly sales summary charts, taking colours
 * and fonts from the WPF application resources. CarregarGraficoEvolucaoMes works out the month's
 * first and last day, then fills the X axis, the Y axis and the series in that order. The series
 * list always holds the current month, the same month one year earlier and the recent-months line,
 * plus a forecast line when one is produced. Each step replaces its whole bound property with a
 * newly built collection.
 */
using LiveChartsCore;
using LiveChartsCore.Measure;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Painting;
using LiveChartsCore.SkiaSharpView.Painting.Effects;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using SkiaSharp;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Views.Modulos.Acompanhamento.Mes
{
    public partial class ResumoMesVM : INotifyPropertyChanged
    {
        #region [ Gráfico de vendas nos últimos meses ]

        void CarregarGraficoVendasUltimosMeses(IEnumerable<string> nomesMeses)
        {
            // Creates a single X axis labelled with the given month names. ToArray reads the
            // sequence once, so the labels are fixed when the method runs.
            XVendasUltimosMeses = [new Axis {
                Labels = nomesMeses.ToArray(),
                LabelsPaint = new SolidColorPaint {
                    Color = SKColor.Parse(Convert.ToString(Application.Current.FindResource("TextoSecundario"))),
                    FontFamily = Application.Current.FindResource("Bold").ToString(),
                    IsAntialias = false
                },
                TextSize = 11,
            }];
        }

        #endregion

        #region [ Gráfico de vendas no mês ]

        void CarregarGraficoEvolucaoMes(Periodo mes)
        {
            // With no period given, the method returns at once and the axes and series already set
            // stay as they are.
            if (mes is null) return;

            var primeiroDiaDoMes = mes.Inicial.PrimeiroDiaDoMes();
            // Computed but not used by the following steps; an empty VendasForaPeriodo yields the
            // default value.
            var ultimaVendaNoSistema = _virtualDatabase.VendasForaPeriodo.Select(x => x.Emissao).DefaultIfEmpty().Max();
            // The days are taken from the start of the first date's month to the end of the last
            // date's month, so a partial period still fills whole months.
            var ultimoDiaDoMes = mes.Final.UltimoDiaDoMes();

            CarregarEixoXGraficoEvolucaoMes(primeiroDiaDoMes, ultimoDiaDoMes);

            CarregarEixoYGraficoEvolucaoMes(primeiroDiaDoMes, ultimoDiaDoMes);

            CarregarSeriesGrafico(primeiroDiaDoMes, ultimoDiaDoMes, mes);
        }

        void CarregarEixoXGraficoEvolucaoMes(DateOnly primeiroDiaDoMes, DateOnly ultimoDiaDoMes)
        {
            XEvolucaoMes = [new Axis {
                IsInverted = false,
                ShowSeparatorLines = true,
                Labels = primeiroDiaDoMes.RangeDias(ultimoDiaDoMes).Select(dia => dia.ToShortDateString()).ToArray(),
                TextSize = 11,
                MinLimit = 0,
                SeparatorsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda")))),
                LabelsPaint = new SolidColorPaint {
                    Color = SKColor.Parse(Convert.ToString(Application.Current.FindResource("TextoSecundario"))),
                    FontFamily = Application.Current.FindResource("Bold").ToString(),
                    IsAntialias = false
                },
            }];
        }

        void CarregarEixoYGraficoEvolucaoMes(DateOnly primeiroDiaDoMes, DateOnly ultimoDiaDoMes)
        {
            YEvolucaoMes = [
                new Axis
                {
                    // Tick values are shown as currency in the current culture.
                    Labeler = (valor) => valor.ToString("C"),
                    TextSize = 11,
                    SeparatorsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda")))),
                },
            ];
        }

        void CarregarSeriesGrafico(DateOnly primeiroDiaDoMes, DateOnly ultimoDiaDoMes, Periodo mes)
        {
            int strokeThickness = 2;
            // With a thickness of 2, the dash pattern is 6 units drawn followed by 6 units blank.
            // The same effect object is passed to every dashed series.
            var dashEffect = new DashEffect(new float[] { 3 * strokeThickness, 3 * strokeThickness });
            var seriesEvolucaoMes = new List<ISeries>
            {
                SerieEvolucaoDoMes(primeiroDiaDoMes, ultimoDiaDoMes),
                SerieEvolucaoAnoAnterior(primeiroDiaDoMes, ultimoDiaDoMes, strokeThickness, dashEffect),
                SerieNosUltimosMeses(primeiroDiaDoMes, ultimoDiaDoMes, strokeThickness, dashEffect)
            };

            // The forecast series can be null, so it is added only when one is returned and always
            // comes after the three fixed series.
            ISeries seriePrevisaoMes = SeriePrevisaoMes(PrevisaoMes, mes, primeiroDiaDoMes, ultimoDiaDoMes, strokeThickness, dashEffect);
            if (seriePrevisaoMes is not null)
                seriesEvolucaoMes.Add(seriePrevisaoMes);

            SeriesEvolucaoMes = seriesEvolucaoMes;
        }

        ISeries SerieEvolucaoDoMes(DateOnly primeiroDiaDoMes, DateOnly ultimoDiaDoMes)
        {
            const string escopo = "Vendas no mês";

            // Each day is passed as a one-day period whose start and end are both that day, which
            // gives one accumulated value per day.
            var evolucao = EvolucaoServices.GetEvolucaoAcumulada(_virtualDatabase, primeiroDiaDoMes, ultimoDiaDoMes, data => new(data, data), new Valor(_virtualDatabase));

            var colorBase = (SolidColorBrush)Application.Current.FindResource("DinheiroPositivo");
            // The fill under the line is the theme colour at 10% opacity, and the stroke keeps the
            // full colour.
            var colorOpacity = colorBase.ApplyOpacity(0.1);

            return new LineSeries<double>
            {
                Name = escopo,
                Values = evolucao.Where(x => x.periodo.Final <= _virtualDatabase.PeriodoPermitido.Final).Select(x => x.valorAcumulado).ToArray(),
                Fill = new SolidColorPaint(SKColor.Parse(colorOpacity.ToString()), 1),
                Stroke = new SolidColorPaint
                {
                    Color = SKColor.Parse(colorBase.ToString()),
                    StrokeThickness = 4
                },
                GeometryStroke = null,
                GeometrySize = 0,
                ZIndex = -999,
                GeometryFill = null,
                YToolTipLabelFormatter = _ => $"{escopo}",
                DataLabelsFormatter = value => $"{value.Coordinate.PrimaryValue:C}"
            };
        }

        ISeries SerieEvolucaoAnoAnterior(DateOnly primeiroDiaDoMesAtual, DateOnly ultimoDiaDoMesAtual, int strokeThickness, PathEffect effect)
        {
            const string escopo = "Ano anterior";

            // The comparison month is the same month one year earlier, starting on day 1.
            var primeiroDiaDoMesAnoAnterior = new DateOnly(primeiroDiaDoMesAtual.Year - 1, primeiroDiaDoMesAtual.Month, 1);
            // Moving one month ahead and back one day gives the last day of that month. For
            // February, this is the 28th or 29th depending on that year.
            var ultimoDiaDoMesAnoAnterior = primeiroDiaDoMesAnoAnterior.AddMonths(1).AddDays(-1);

            var evolucao = EvolucaoServices.GetEvolucaoAcumulada(_virtualDatabase, primeiroDiaDoMesAnoAnterior, ultimoDiaDoMesAnoAnterior, data => new(data, data), new Valor(_virtualDatabase));

            return new LineSeries<double>
            {
                Name = escopo,
                Values = evolucao.Select(x => x.valorAcumulado).ToArray(),

                Stroke = new SolidColorPaint
                {
                    Color = SKColor.Parse("#CCFF667C"),
                    StrokeCap = SKStrokeCap.Round,
                    StrokeThickness = strokeThickness,
                    PathEffect = effect
                },
                GeometryStroke = null,
                GeometrySize = 0,
                Fill = null,
                ZIndex = 1,
                GeometryFill = null,
                YToolTipLabelFormatter = value => $"{escopo}",
                DataLabelsFormatter = value => $"{value.Coordinate.PrimaryValue:C}",
            };
        }

        #endregion
    }
}
