using System.Windows;
using System.Windows.Media;
using Cyreren.Helpers.Datas;
using LiveChartsCore;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Painting;
using SkiaSharp;
using ValraRen.Services;

namespace ValraRen.Views.Modulos.Historico.EvolucaoVendas
{
    /// <summary>
    /// The chart and summary of the sales evolution that Atualiza asks for (CriarTema,
    /// CarregaValoresEPeriodos, PreencheResumo), on the axes and series helpers of
    /// EvolucaoVendasView.cs: one column per period and, on the last period, the forecast.
    /// </summary>
    public partial class EvolucaoVendasView
    {
        /// <summary>
        /// What the module shows: chart and table, chart only or table only. (Also in
        /// EvolucaoVendasView.MontarGrafico.cs, which stays out of the build.)
        /// </summary>
        enum eTipoExibicao
        {
            GraficoERelatorio,
            Grafico,
            Relatorio
        }

        private void CriarTema(List<EvolucaoItemComAno> evolucao, IList<PeriodoCalendario> periodos)
        {
            // The axes read theme resources, so they are built on the UI thread.
            Dispatcher.Invoke(() => ConfigurarEixos(periodos));
        }

        private Task CarregaValoresEPeriodos(List<EvolucaoItemComAno> evolucao, IList<PeriodoCalendario> periodos)
        {
            return Dispatcher.Invoke(() => ConfigurarSeriesAsync(periodos));
        }

        private ISeries CriarSerieEvolucao(Func<double, string> formatter)
        {
            var serie = new ColumnSeries<GraficoItem>
            {
                Name = ElementoValor.NomePlural,
                Values = (_evolucao ?? []).Select(GetGraficoItem).ToArray(),
                Fill = new SolidColorPaint(SKColor.Parse(((SolidColorBrush)Application.Current.FindResource("CorPadrao")).ToString())),
                YToolTipLabelFormatter = point => formatter(point.Coordinate.PrimaryValue),
                DataLabelsFormatter = point => formatter(point.Coordinate.PrimaryValue),
                MaxBarWidth = 400,
                IgnoresBarPosition = true,
                ZIndex = 1
            };

            serie.DataPointerDown += ColumnSeries_DataPointerDown;
            serie.PointMeasured += ColumnSeries_PointMeasured;
            serie.ChartPointPointerHover += ColumnSeries_DataPointerHover;
            serie.ChartPointPointerHoverLost += ColumnSeries_ChartPointPointerHoverLost;
            return serie;
        }

        /// <summary>
        /// The forecast of the last period (PrevisaoServices) as a second series, placed on that
        /// period; none when the value or the period allows no forecast.
        /// </summary>
        private async Task<ISeries?> CriarSeriePrevisaoAsync()
        {
            var ultimo = _evolucao?.LastOrDefault();
            if (ultimo == null || VirtualDatabase == null)
            {
                Previsao = null;
                return null;
            }

            var (previsao, _) = await PrevisaoServices.GetPrevisaoAsync(ultimo.Periodo, Convert.ToDecimal(ultimo.Valor), ElementoValor, VirtualDatabase);
            Previsao = previsao;

            var dados = GetDadosPrevisao(previsao, _evolucao!.Count);
            if (dados == null)
                return null;

            return new ColumnSeries<double?>
            {
                Name = "Previsão",
                Values = dados.Select(valor => valor.HasValue ? (double?)Convert.ToDouble(valor.Value) : null).ToArray(),
                Fill = new SolidColorPaint(GetCorPrevisaoIA()),
                MaxBarWidth = 400,
                IgnoresBarPosition = true,
                IsVisible = TipoGrafico == eTipoGrafico.Total,
                ZIndex = 0
            };
        }

        private void PreencheResumo(List<EvolucaoItemComAno> evolucao)
        {
            var periodosCompletos = CalcularPeriodosCompletos(evolucao);

            ValorTotalFomatado = ElementoValor.FormatoTotal(ElementoValor.GetTotal());
            MediaFormatada = ElementoValor.FormatoMedia(CalcularMedia(periodosCompletos));
            CrescimentoMedio = CalcularVariacao(periodosCompletos);
            CrescimentoPercentualMedio = CalcularPerVariacao(periodosCompletos);
            ValorUltimoPeriodo = evolucao.Count == 0 ? "-" : ElementoValor.FormatoTotal(Convert.ToDouble(evolucao[^1].Valor));
        }

        private GraficoItem GetGraficoItem(EvolucaoItemComAno item)
        {
            var formato = ElementoValor.FormatoTotal;
            PeriodoValor? GetPeriodoValor(PeriodoCalendario? periodo, object? valor)
            {
                if (periodo == null)
                    return null;
                var numero = Convert.ToDouble(valor ?? 0);
                return new PeriodoValor(periodo, periodo.ToString(), periodo.ToShortString(), numero, formato(numero));
            }

            var atual = GetPeriodoValor(item.Periodo, item.Valor)!;
            var anterior = GetPeriodoValor(item.PeriodoAnterior, item.ValorAnterior);
            var anoAnterior = GetPeriodoValor(item.PeriodoAnoAnterior, item.ValorAnoAnterior);

            EvolucaoValor? GetEvolucao(PeriodoValor? comparado, float percentual) =>
                comparado == null ? null : new EvolucaoValor(atual.Valor - comparado.Valor, formato(atual.Valor - comparado.Valor), percentual);

            return new GraficoItem(atual, anterior, anoAnterior, GetEvolucao(anterior, item.Evolucao), GetEvolucao(anoAnterior, item.EvolucaoAnoAnterior));
        }
    }

    /// <summary>
    /// One column: the current, previous and year-before periods with the two comparisons. (Also
    /// in EvolucaoVendasView.MontarGrafico.cs, which stays out of the build.)
    /// </summary>
    public class GraficoItem
    {
        public PeriodoValor PeriodoAtual { get; set; }
        public PeriodoValor? PeriodoAnterior { get; set; }
        public PeriodoValor? PeriodoAnoAnterior { get; set; }

        public EvolucaoValor? EvolucaoPeriodo { get; set; }
        public EvolucaoValor? EvolucaoAno { get; set; }

        public GraficoItem(PeriodoValor periodoAtual, PeriodoValor? periodoAnterior, PeriodoValor? periodoAnoAnterior, EvolucaoValor? evolucaoPeriodo, EvolucaoValor? evolucaoAno)
        {
            PeriodoAtual = periodoAtual;
            PeriodoAnterior = periodoAnterior;
            PeriodoAnoAnterior = periodoAnoAnterior;
            EvolucaoPeriodo = evolucaoPeriodo;
            EvolucaoAno = evolucaoAno;
        }
    }
}
