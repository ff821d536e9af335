/*
 * Builds the progress record for a client-openings goal from a MetaResponse and the virtual
 * database, as of a reference date that defaults to today. The main method counts openings from
 * the goal start up to the earlier of that date and the goal end, then derives status, deadline
 * state, percentages and pending count. When the goal has started and daily evolution data exists,
 * it also builds a LiveCharts line chart with accumulated openings, an evenly rising expected line
 * and a flat goal line. Its local functions capture metaResponse, virtualDatabase and data, and
 * the chart styling reads named resources from Application.Current.
 */
using ValraRen.Helpers.Extensions;
using ValraRen.Services.MetaServices;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Andamento;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using SkiaSharp;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.Factories
{
    /// <summary>
    /// Extends MetaAndamentoFactory and takes the deadline percentage from that base class's static
    /// GetPercentualPrazoAtingido.
    /// </summary>
    public class MetaAndamentoAberturasFactory : MetaAndamentoFactory
    {
        /// <summary>
        /// Only exactly 1 gets the singular, so 0 gives "0 clientes" and 3 gives "3 clientes".
        /// </summary>
        private string GetQuantidadeFormatada(int aberturas)
        {
            return aberturas != 1 ? $"{aberturas} clientes" : "1 cliente";
        }

        /// <summary>
        /// Uses today as the reference date, so the same goal gives different figures on different
        /// days.
        /// </summary>
        public MetaAndamento GetFromMetaResponse(MetaResponse metaResponse, Database virtualDatabase)
        {
            return GetFromMetaResponse(metaResponse, virtualDatabase, DateTime.Today.ToDateOnly());
        }

        public MetaAndamento GetFromMetaResponse(MetaResponse metaResponse, Database virtualDatabase, DateOnly data)
        {
            ArgumentNullExceptionExtensions.ThrowIfNull(metaResponse, virtualDatabase);

            // The count never includes openings after DataFim, because GetTotalAberto caps the end
            // of the period at the deadline.
            var totalAberto = GetTotalAberto(data);

            /*
             * Em alguns casos, o gráfico retornava nulo por não possuir os dados necessários lá na frente
             */
            var plotarGrafico = GetPlotarGrafico();
            // PercentualValorAtingido is a fraction, not a percentage: 15 of 20 gives 0.75, and a
            // zero goal gives 0 instead of Infinity or NaN from float division. ValorPendente goes
            // negative once the goal is passed: 25 of 20 gives -5.
            var aberturasMeta = metaResponse.Aberturas;

            // StatusPrazo is NaoIniciado before DataInicio, EmAndamento up to and including
            // DataFim, and Finalizado after it. The three chart fields and NomesPeriodos stay null
            // when no chart is built.
            return new MetaAndamentoAberturas
            {
                ID = metaResponse.ID,
                Nome = metaResponse.Nome,
                Status = GetStatusAberturas(totalAberto),
                PercentualValorAtingido = aberturasMeta == 0 ? 0 : Convert.ToSingle(totalAberto) / aberturasMeta,
                ValorMeta = aberturasMeta,
                ValorRealizado = totalAberto,
                ValorPendente = aberturasMeta - totalAberto,
                DataInicio = metaResponse.DataInicio,
                Prazo = metaResponse.DataFim,
                PercentualPrazoAtingido = MetaAndamentoFactory.GetPercentualPrazoAtingido(metaResponse, data),
                DiasParaPrazoFinal = data.DiasAte(metaResponse.DataFim),
                StatusPrazo = data < metaResponse.DataInicio ? eStatusPrazo.NaoIniciado : data <= metaResponse.DataFim ? eStatusPrazo.EmAndamento : eStatusPrazo.Finalizado,
                GraficoSeries = plotarGrafico == null ? null : plotarGrafico.Value.Item1,
                GraficoXAxes = plotarGrafico == null ? null : plotarGrafico.Value.Item2,
                GraficoYAxes = plotarGrafico == null ? null : plotarGrafico.Value.Item3,
                AcessoRestrito = metaResponse.Restrito,
                UsuarioClienteID = metaResponse.UsuarioClienteID,
                UsuarioClienteNome = metaResponse.UsuarioClienteNome,
                NomesPeriodos = plotarGrafico == null ? null : plotarGrafico.Value.Item4.Select(x => x.ToString()).ToList(),
                Observacoes = metaResponse.Observacoes
            };

            (List<LiveChartsCore.ISeries>, List<LiveChartsCore.SkiaSharpView.Axis>, List<LiveChartsCore.SkiaSharpView.Axis>, List<Periodo>)? GetPlotarGrafico()
            {
                // Before the goal starts there is nothing to plot, so no chart is built.
                if (metaResponse.DataInicio > data)
                    return null;

                // The evolution is a lazy Select, so Any, Count and each series below run the
                // projection again.
                var evolucao = GetEvolucao();

                // This check also keeps quantidadePeriodos above zero in GetSerieEsperado.
                if (evolucao == null || !evolucao.Any())
                    return null;

                var serieAbertos = GetSerieAbertos(evolucao);
                var serieMeta = GetSerieMeta();
                var serieEsperado = GetSerieEsperado();
                var xAxes = GetXAxes(evolucao);
                var yAxes = GetYAxes();
                var periodos = evolucao.Select(x => x.PeriodoMenorDataInicioFim).ToList();

                // List order does not set the layering. ZIndex does: the openings line (2) draws
                // over the goal line (1), which draws over the expected line (-999).
                return (new List<LiveChartsCore.ISeries> { serieAbertos, serieEsperado, serieMeta }, xAxes, yAxes, periodos);

                LiveChartsCore.SkiaSharpView.LineSeries<decimal> GetSerieMeta()
                {
                    var espessura = 2;
                    // With a thickness of 2, the dash pattern is 6 units drawn and 6 skipped,
                    // starting at offset 0.
                    var tracejado = new LiveChartsCore.SkiaSharpView.Painting.Effects.DashEffect(new float[] { 3 * espessura, 3 * espessura }, 0);

                    // One point per day, each equal to metaResponse.Aberturas, which draws a flat
                    // line at the goal level across the whole period.
                    return new LiveChartsCore.SkiaSharpView.LineSeries<decimal>
                    {
                        Name = "Meta",
                        Values = Enumerable.Repeat(metaResponse.Aberturas, evolucao.Count()).Select(x => Convert.ToDecimal(x)).ToList(),
                        Stroke = new LiveChartsCore.SkiaSharpView.Painting.SolidColorPaint
                        {
                            Color = SKColor.Parse("#15CB9A"),
                            StrokeCap = SKStrokeCap.Round,
                            StrokeThickness = espessura,
                            PathEffect = tracejado
                        },
                        GeometryStroke = null,
                        GeometrySize = 0,
                        GeometryFill = null,
                        Fill = null,
                        ZIndex = 1,
                        DataPadding = new LiveChartsCore.Drawing.LvcPoint(0, 0),
                        YToolTipLabelFormatter = value => "Meta",
                        DataLabelsFormatter = value => GetQuantidadeFormatada(Convert.ToInt32(value.Coordinate.PrimaryValue))
                    };
                }

                LiveChartsCore.SkiaSharpView.LineSeries<decimal> GetSerieEsperado()
                {
                    var espessura = 2;
                    var tracejado = new LiveChartsCore.SkiaSharpView.Painting.Effects.DashEffect(new float[] { 3 * espessura, 3 * espessura }, 0);
                    var quantidadePeriodos = evolucao.Count();
                    // The goal is spread evenly over the days. A goal of 30 over 10 days gives 3
                    // per day and values 3, 6, …, 30, so the last day reaches the full goal.
                    var metaIncrementoPorPeriodo = Convert.ToDouble(metaResponse.Aberturas) / quantidadePeriodos;

                    // Data labels convert the decimal with Convert.ToInt32, which rounds to the
                    // nearest whole number (2.5 becomes 2), so fractional expected values show as
                    // whole client counts.
                    return new LiveChartsCore.SkiaSharpView.LineSeries<decimal>
                    {
                        Name = "Esperado",
                        Values = Enumerable.Range(0, quantidadePeriodos).Select(x => metaIncrementoPorPeriodo * (x + 1)).Select(x => Convert.ToDecimal(x)).ToList(),
                        Stroke = new LiveChartsCore.SkiaSharpView.Painting.SolidColorPaint
                        {
                            Color = SKColor.Parse("#F2BD45"),
                            StrokeCap = SKStrokeCap.Round,
                            StrokeThickness = espessura,
                            PathEffect = tracejado
                        },
                        GeometryStroke = null,
                        GeometrySize = 0,
                        GeometryFill = null,
                        Fill = null,
                        ZIndex = -999,
                        DataPadding = new LiveChartsCore.Drawing.LvcPoint(0, 0),
                        YToolTipLabelFormatter = value => "Esperado",
                        DataLabelsFormatter = value => GetQuantidadeFormatada(Convert.ToInt32(value.Coordinate.PrimaryValue))
                    };
                }
            }

            // Only days ending on or before the reference date are kept. This line stops at that
            // date, while the goal and expected lines and the X labels cover the whole period.
            LiveChartsCore.SkiaSharpView.LineSeries<decimal> GetSerieAbertos(IEnumerable<(Periodo PeriodoMenorDataInicioFim, decimal Aberto)> evolucao)
            {
                // The stroke colour is the string form of the CorPadrao resource, so that resource
                // must convert to text that SKColor.Parse accepts.
                return new LiveChartsCore.SkiaSharpView.LineSeries<decimal>
                {
                    Name = "Clientes abertos",
                    Values = evolucao.Where(x => x.PeriodoMenorDataInicioFim.Final <= data).Select(x => x.Aberto).ToArray(),
                    Stroke = new LiveChartsCore.SkiaSharpView.Painting.SolidColorPaint
                    {
                        StrokeThickness = 3,
                        Color = SKColor.Parse(Application.Current.FindResource("CorPadrao").ToString())
                    },
                    GeometryFill = null,
                    Fill = new LiveChartsCore.SkiaSharpView.Painting.LinearGradientPaint(
                        new SKColor(1, 186, 239, 150),
                        new SKColor(1, 211, 239, 20),
                        new SKPoint(0, 0),
                        new SKPoint(0, 1)),
                    GeometrySize = 0,
                    LineSmoothness = 0,
                    ZIndex = 2,
                    YToolTipLabelFormatter = value => "Clientes abertos",
                    DataLabelsFormatter = value => GetQuantidadeFormatada(Convert.ToInt32(value.Coordinate.PrimaryValue))
                };
            }

            List<LiveChartsCore.SkiaSharpView.Axis> GetYAxes()
            {
                return new List<LiveChartsCore.SkiaSharpView.Axis>
                {
                    new LiveChartsCore.SkiaSharpView.Axis
                    {
                        // MinLimit 0 keeps the Y axis starting at zero. Tick values are converted
                        // to int before being labelled as client counts.
                        Labeler = aberturas => GetQuantidadeFormatada(Convert.ToInt32(aberturas)),
                        TextSize = 11,
                        MinLimit = 0,
                        SeparatorsPaint = new LiveChartsCore.SkiaSharpView.Painting.SolidColorPaint(
                            SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda"))))
                    }
                };
            }

            // Traz o acumulado por dia; o dia é usado como início e fim do Periodo, também como forma de exibição.
            IEnumerable<(Periodo PeriodoMenorDataInicioFim, decimal Aberto)> GetEvolucao()
            {
                // Each daily item becomes a one-day Periodo whose start and end are the same date.
                // That Periodo also supplies the X labels and the NomesPeriodos strings.
                return AberturaClientesServices
                    .GetEvolucaoAberturasAcumuladoPorDia(virtualDatabase, new Periodo(metaResponse.DataInicio, metaResponse.DataFim), true)
                    .Select(x => (new Periodo(x.Item1, x.Item1), Convert.ToDecimal(x.Item2)));
            }

            // The parameter shadows the outer data but receives the same value. The end is the
            // earlier of that date and DataFim: for a goal ending on day 31, a reference on day 10
            // counts days 1 to 10, and one on day 40 counts days 1 to 31.
            int GetTotalAberto(DateOnly data)
            {
                var dataFinal = data < metaResponse.DataFim ? data : metaResponse.DataFim;
                return AberturaClientesServices.GetTotalAberto(virtualDatabase, new Periodo(metaResponse.DataInicio, dataFinal), true);
            }

            // The order of checks matters. A reached goal is Atingida even after the deadline, so
            // 20 of 20 counted after DataFim is still Atingida. Only a shortfall after DataFim
            // gives NaoAlcancada, for example 19 of 20.
            eStatusMeta GetStatusAberturas(int aberturasNoPeriodo)
            {
                if (data < metaResponse.DataInicio)
                    return eStatusMeta.NaoIniciada;

                if (aberturasNoPeriodo >= metaResponse.Aberturas)
                    return eStatusMeta.Atingida;

                if (data <= metaResponse.DataFim)
                    return eStatusMeta.EmAndamento;

                return eStatusMeta.NaoAlcancada;
            }
        }

        /// <summary>
        /// Builds one hidden X axis with one label per day, from Periodo.ToShortString. It reads
        /// TextoSecundario, Bold, BordaControle and Borda from the application resources, and the
        /// cast requires BordaControle to be a SolidColorBrush.
        /// </summary>
        private static List<LiveChartsCore.SkiaSharpView.Axis> GetXAxes(IEnumerable<(Periodo PeriodoMenorDataInicioFim, decimal Aberto)> evolucao)
        {
            var skColor = SKColor.Parse(Convert.ToString(Application.Current.FindResource("TextoSecundario")));
            var fontFamily = Application.Current.FindResource("Bold").ToString();
            var linhaSeparadora = (SolidColorBrush)Application.Current.FindResource("BordaControle");

            var grafico = new List<LiveChartsCore.SkiaSharpView.Axis>
            {
                new LiveChartsCore.SkiaSharpView.Axis
                {
                    Labels = evolucao.Select(x => x.PeriodoMenorDataInicioFim.ToShortString()).ToArray(),

                    //Define os labels do eixo X
                    LabelsPaint = new LiveChartsCore.SkiaSharpView.Painting.SolidColorPaint()
                    {
                        Color = skColor,
                        FontFamily = fontFamily,
                        IsAntialias = false
                    },
                    TextSize = 11,
                    IsVisible = false,

                    CrosshairPaint = new LiveChartsCore.SkiaSharpView.Painting.SolidColorPaint()
                    {
                        Color = new SKColor(
                            linhaSeparadora.Color.R,
                            linhaSeparadora.Color.G,
                            linhaSeparadora.Color.B),
                        StrokeThickness = 3
                    },
                    CrosshairPadding = new LiveChartsCore.Drawing.Padding(10, 20, 10, 10),
                    SeparatorsPaint = new LiveChartsCore.SkiaSharpView.Painting.SolidColorPaint(
                        SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda"))))
                }
            };

            // The crosshair colour copies only R, G and B from the brush, so it is drawn fully
            // opaque whatever the brush's alpha.
            return grafico;
        }
    }
}
