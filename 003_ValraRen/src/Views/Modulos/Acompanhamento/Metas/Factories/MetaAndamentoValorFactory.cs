/*
 * Builds the progress model for a sales-value goal as of a given date. It sums the item values of
 * sales issued from the goal's start up to the earlier of that date and the goal's end, then
 * derives the status, percentages and days left from that total. Once the goal has started, it
 * also assembles a LiveCharts line chart. The local functions all close over metaResponse,
 * virtualDatabase and data, and GetGrafico fetches the evolution once and hands that same sequence
 * to every series and X-axis builder. Colours and fonts are read from WPF application resources,
 * so a running Application with those keys is needed.
 */
using LiveChartsCore;
using LiveChartsCore.Defaults;
using LiveChartsCore.Drawing;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Drawing.Geometries;
using LiveChartsCore.SkiaSharpView.Painting;
using LiveChartsCore.SkiaSharpView.Painting.Effects;
using ValraRen.Helpers.Extensions;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Services.MetaServices;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Andamento;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using SkiaSharp;
using System.Windows;
using System.Windows.Media;

using ChartEntry = (Cyreren.Helpers.Datas.Periodo periodo, decimal valor);
using ChartParams = (System.Collections.Generic.List<LiveChartsCore.ISeries> gSeries, System.Collections.Generic.List<LiveChartsCore.SkiaSharpView.Axis> xAxes, System.Collections.Generic.List<LiveChartsCore.SkiaSharpView.Axis> yAxes, System.Collections.Generic.List<Cyreren.Helpers.Datas.Periodo> periodos);

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.Factories;

public class MetaAndamentoValorFactory : MetaAndamentoFactory
{
    /// <summary>
    /// Convenience overload that evaluates the goal as of today, converted to a DateOnly.
    /// </summary>
    public MetaAndamento GetFromMetaResponse(MetaResponse metaResponse, Database virtualDatabase)
    {
        return GetFromMetaResponse(metaResponse, virtualDatabase, DateTime.Today.ToDateOnly());
    }

    public MetaAndamento GetFromMetaResponse(MetaResponse metaResponse, Database virtualDatabase, DateOnly data)
    {
        ArgumentNullExceptionExtensions.ThrowIfNull(metaResponse, virtualDatabase);

        // The total is computed once up front so the status, percentage, realised and pending
        // values all agree.
        var valorNoPeriodo = CalcularValorNoPeriodo();
        var grafico = GetGrafico();
        var valorDaMeta = metaResponse.Valor;

        // PercentualValorAtingido is a ratio, not a percentage: 7,500 realised against a 10,000
        // goal gives 0.75, and a zero goal yields 0 instead of dividing by zero. ValorPendente
        // goes negative once the goal is exceeded. StatusPrazo treats the end date as still in
        // progress. The four chart properties stay null whenever GetGrafico returns null.
        return new MetaAndamentoValor
        {
            ID = metaResponse.ID,
            Nome = metaResponse.Nome,
            Status = GetStatus(valorNoPeriodo),
            PercentualValorAtingido = valorDaMeta == 0 ? 0 : Convert.ToSingle(valorNoPeriodo / valorDaMeta),
            ValorMeta = valorDaMeta,
            ValorRealizado = valorNoPeriodo,
            ValorPendente = valorDaMeta - valorNoPeriodo,
            DataInicio = metaResponse.DataInicio,
            Prazo = metaResponse.DataFim,
            PercentualPrazoAtingido = MetaAndamentoFactory.GetPercentualPrazoAtingido(metaResponse, data),
            DiasParaPrazoFinal = data.DiasAte(metaResponse.DataFim),
            StatusPrazo = data < metaResponse.DataInicio ? eStatusPrazo.NaoIniciado : data <= metaResponse.DataFim ? eStatusPrazo.EmAndamento : eStatusPrazo.Finalizado,
            GraficoSeries = grafico == null ? null : grafico.Value.gSeries,
            GraficoXAxes = grafico == null ? null : grafico.Value.xAxes,
            GraficoYAxes = grafico == null ? null : grafico.Value.yAxes,
            AcessoRestrito = metaResponse.Restrito,
            UsuarioClienteID = metaResponse.UsuarioClienteID,
            UsuarioClienteNome = metaResponse.UsuarioClienteNome,
            NomesPeriodos = grafico == null ? null : grafico.Value.periodos.Select(x => x.ToString()).ToList(),
            Observacoes = metaResponse.Observacoes,
        };

        decimal CalcularValorNoPeriodo()
        {
            // Clamps the upper bound: for a goal from 1 Jan to 31 Mar, a date of 15 Feb sums
            // through 15 Feb, while 10 Apr sums only through 31 Mar. Both bounds are inclusive.
            // Because sales are joined to their product lines, a sale with no lines adds nothing,
            // and no matching rows sums to 0.
            var dataFinal = data < metaResponse.DataFim ? data : metaResponse.DataFim;

            return virtualDatabase.TodasVendas.Join(virtualDatabase.TodasVendasProduto,
                       venda => venda.ID,
                       vendaProduto => vendaProduto.VendaID,
                       (venda, vendaProduto) => new { venda, vendaProduto })
                   .Where(a => a.venda.Emissao >= metaResponse.DataInicio && a.venda.Emissao <= dataFinal)
                   .Sum(a => a.vendaProduto.Valor);
        }

        // Checks run in order. Before the start date the goal is never Atingida, however high the
        // total. Reaching the value counts as Atingida even after the deadline. Otherwise it is
        // EmAndamento through the end date inclusive, then NaoAlcancada.
        eStatusMeta GetStatus(decimal valorNoPeriodo)
        {
            if (data < metaResponse.DataInicio)
            {
                return eStatusMeta.NaoIniciada;
            }

            if (valorNoPeriodo >= metaResponse.Valor)
            {
                return eStatusMeta.Atingida;
            }

            return data <= metaResponse.DataFim ? eStatusMeta.EmAndamento : eStatusMeta.NaoAlcancada;
        }

        ChartParams? GetGrafico()
        {
            // No chart exists before the goal starts.
            if (metaResponse.DataInicio > data)
            {
                return null;
            }

            var evolucao = GetEvolucao();
            // An absent or empty evolution also yields no chart, which keeps GetEsperadoSeries
            // from dividing the goal by zero periods.
            if (evolucao == null || !evolucao.Any())
            {
                return null;
            }

            var valorInSeries = GetValorInSeries(evolucao);
            var metaSeries = GetMetaSeries(evolucao);
            var esperadoSeries = GetEsperadoSeries(evolucao);
            var xAxes = GetXAxes(evolucao);
            var yAxes = GetYAxes();
            var periodos = evolucao.Select(x => x.periodo).ToList();

            // List order is Vendas, Esperado, Meta, but the ZIndex values set on each series
            // decide which line is drawn on top.
            return (new List<ISeries>
            {
                valorInSeries,
                esperadoSeries,
                metaSeries
            }, xAxes, yAxes, periodos);
        }

        IEnumerable<ChartEntry>? GetEvolucao()
        {
            var valor = new Valor(virtualDatabase);
            // The evolution spans the goal's whole range, not just up to data, and each period is
            // built from a single date passed as both of its bounds.
            var evolucao = EvolucaoServices.GetEvolucao(virtualDatabase, metaResponse.DataInicio, metaResponse.DataFim,
                data => new Periodo(data, data), valor, true, true);

            return evolucao;
        }

        LineSeries<decimal> GetValorInSeries(IEnumerable<ChartEntry> evolucao)
        {
            // Only periods ending on or before the reference date are plotted, so the sales line
            // stops at that date while the Meta and Esperado lines span the full goal.
            var dataSeries = new LineSeries<decimal>
            {
                Name = "Vendas",
                Values = evolucao.Where(x => x.periodo.Final <= data).Select(x => x.valor).ToArray(),
                Stroke = new SolidColorPaint
                {
                    StrokeThickness = 3,
                    Color = SKColor.Parse(Application.Current.FindResource("CorPadrao").ToString())
                },
                GeometryFill = null,
                Fill = new LinearGradientPaint(new SKColor(1, 186, 239, 150), new SKColor(1, 211, 239, 20), new SKPoint(0f, 0f), new SKPoint(0f, 1f)),
                GeometrySize = 0,
                LineSmoothness = 0,
                ZIndex = 2,
                YToolTipLabelFormatter = (value) => "Vendas",
                DataLabelsFormatter = (value) => value.Coordinate.PrimaryValue.ToString("C")
            };

            return dataSeries;
        }

        LineSeries<decimal> GetMetaSeries(IEnumerable<ChartEntry> evolucao)
        {
            // Gives a dash pattern of 6 units on and 6 off, scaled by the stroke thickness.
            const int strokeThickness = 2;
            var pathEffect = new DashEffect(new[] { 3f * strokeThickness, 3f * strokeThickness }, 0);

            // A flat line at the goal value, with one point per period so it aligns with the X
            // labels.
            var series = new LineSeries<decimal>
            {
                Name = "Meta",
                Values = Enumerable.Repeat(metaResponse.Valor, evolucao.Count()).ToList(),
                Stroke = new SolidColorPaint
                {
                    Color = SKColor.Parse("#15CB9A"),
                    StrokeCap = SKStrokeCap.Round,
                    StrokeThickness = strokeThickness,
                    PathEffect = pathEffect
                },
                GeometryStroke = null,
                GeometrySize = 0,
                GeometryFill = null,
                Fill = null,
                ZIndex = 1,
                DataPadding = new LvcPoint(0, 0),
                YToolTipLabelFormatter = (value) => "Meta",
                DataLabelsFormatter = (value) => value.Coordinate.PrimaryValue.ToString("C")
            };

            return series;
        }

        LineSeries<decimal> GetEsperadoSeries(IEnumerable<ChartEntry> evolucao)
        {
            const int strokeThickness = 2;
            var pathEffect = new DashEffect(new[] { 3f * strokeThickness, 3f * strokeThickness }, 0);
            var periodos = evolucao.Count();
            // Builds a linear ramp: a 10,000 goal over 4 periods gives 2,500, 5,000, 7,500 and
            // 10,000, so the last point meets the goal up to decimal rounding. ZIndex -999 keeps
            // this line behind the others.
            var metaIncrementoPorPeriodo = metaResponse.Valor / periodos;

            var esperadoSeries = new LineSeries<decimal>
            {
                Name = "Esperado",
                Values = Enumerable.Range(0, periodos).Select(x => metaIncrementoPorPeriodo * (x + 1)).ToList(),
                Stroke = new SolidColorPaint
                {
                    Color = SKColor.Parse("#F2BD45"),
                    StrokeCap = SKStrokeCap.Round,
                    StrokeThickness = strokeThickness,
                    PathEffect = pathEffect
                },
                GeometryStroke = null,
                GeometrySize = 0,
                GeometryFill = null,
                Fill = null,
                ZIndex = -999,
                DataPadding = new LvcPoint(0, 0),
                YToolTipLabelFormatter = (value) => "Esperado",
                DataLabelsFormatter = (value) => value.Coordinate.PrimaryValue.ToString("C")
            };

            return esperadoSeries;
        }

        List<Axis> GetXAxes(IEnumerable<ChartEntry> evolucao)
        {
            var axes = new List<Axis>
            {
                new()
                {
                    // One label per period, in the same order as the series values. The crosshair
                    // colour is rebuilt from the RGB of the BordaControle brush, dropping its
                    // alpha, and that resource must be a SolidColorBrush or the cast throws.
                    Labels = evolucao.Select(x => x.periodo.ToShortString()).ToArray(),
                    TextSize = 11,
                    LabelsPaint = new SolidColorPaint
                    {
                        Color = SKColor.Parse(Convert.ToString(Application.Current.FindResource("TextoSecundario"))),
                        FontFamily = Application.Current.FindResource("Bold").ToString(),
                        IsAntialias = false
                    },
                    IsVisible = false,
                    CrosshairPaint = new SolidColorPaint()
                    {
                        Color = new SKColor(((SolidColorBrush)Application.Current.FindResource("BordaControle")).Color.R, ((SolidColorBrush)Application.Current.FindResource("BordaControle")).Color.G, ((SolidColorBrush)Application.Current.FindResource("BordaControle")).Color.B),
                        StrokeThickness = 3,
                    },
                    CrosshairPadding = new Padding(10, 20, 10, 10),
                    SeparatorsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda"))))
                }
            };

            return axes;
        }

        List<Axis> GetYAxes()
        {
            var axes = new List<Axis>
            {
                new()
                {
                    // Y labels use the total format of the Valor element, matching how sales
                    // values are shown elsewhere. MinLimit 0 anchors the axis at zero even when
                    // every value is small.
                    Labeler = ElementoFactory.GetElemento(eTipoSelecao.Valor, virtualDatabase).FormatoTotal,
                    TextSize = 11,
                    MinLimit = 0,
                    SeparatorsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda")))),
                }
            };

            return axes;
        }
    }
}
