/*
 * Loads the month summary's blocks and builds two of the daily chart's comparison series.
 * LoadEvolucaoVendasAsync sets the totals and evolution text only when values may be shown, then
 * awaits the forecast. After that, on a worker thread, it refreshes the twelve-month chart, the
 * daily chart and the best-selling products; the forecast is set first because both charts read
 * PrevisaoMes. LoadPartnersAsync fills the order, client and representative rankings from
 * _vendasDoMes. CarregaNovidades copies the period's novelty lists. The two series methods build
 * line series with one value per day, starting from the month's first day.
 */
using LiveChartsCore;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Painting;
using LiveChartsCore.SkiaSharpView.Painting.Effects;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using SkiaSharp;

namespace ValraRen.Views.Modulos.Acompanhamento.Mes
{
    /// <summary>
    /// The loaders LoadMesAsync runs and the two series of the month chart that the chart code
    /// asks for: each fills its blocks through the existing Atualizar* and Carregar* methods.
    /// </summary>
    public partial class ResumoMesVM
    {
        private async Task LoadEvolucaoVendasAsync(Periodo mes, List<Venda> vendasMes, List<VendaProduto> vendasProdutosMes, List<VendaProduto> vendasProdutosMesAnterior)
        {
            // The total is computed even when values are hidden, because the forecast below needs
            // it.
            var total = vendasProdutosMes.Sum(x => x.Valor);
            if (ValorVisivel)
            {
                ValorTotal = total;
                ValorMesAnterior = vendasProdutosMesAnterior.Sum(x => x.Valor);
                EvolucaoMes = CalculadoraKPI.Evolucao(total, ValorMesAnterior.Value);
                var diferenca = total - ValorMesAnterior.Value;
                // Positive differences get an explicit "+", negative ones keep the sign the
                // currency format gives them, and zero shows "-". For example, a total of 12000
                // against 10000 shows "+" followed by 2000 in currency.
                EvolucaoMesFormatada = diferenca != 0 ? $"{EvolucaoMes:P0} ({(diferenca > 0 ? "+" : "")}{diferenca:C})" : "-";
            }

            // Only calendar periods get a forecast. Any other Periodo sets null, which clears the
            // forecast column and leaves out the forecast line.
            PrevisaoMes = mes is PeriodoCalendario periodo
                ? (await PrevisaoServices.GetPrevisaoAsync(periodo, total, new Valor(_virtualDatabase), _virtualDatabase)).previsao
                : null;

            // These run one after another in this order, off the calling thread, and only after
            // PrevisaoMes is set.
            await Task.Run(() =>
            {
                AtualizarEvolucaoUltimosMeses(mes, vendasMes, vendasProdutosMes);
                CarregarGraficoEvolucaoMes(mes);
                PopularProdutosMaisVendidos(vendasProdutosMes);
            });
        }

        private Task LoadPartnersAsync(List<VendaProduto> vendasProdutosMes, List<VendaProduto> vendasProdutosMesAnterior) => Task.Run(() =>
        {
            // Sales come from the _vendasDoMes field rather than a parameter, so it must already
            // hold the month's sales.
            MaioresPedidos = PedidoItemRanking.GetMaioresPedidos(_virtualDatabase, _vendasDoMes, vendasProdutosMes, 10);
            AtualizarMaioresClientes(_vendasDoMes, vendasProdutosMes);
            AtualizarMaioresRepresentantes(vendasProdutosMes, _vendasDoMes);
            AtualizarRepresentantesMaisAtendimentos(_vendasDoMes);
        });

        private void CarregaNovidades(Periodo periodo, List<Venda> vendasPeriodo)
        {
            var novidades = NovidadesPeriodo.Calcula(_virtualDatabase, periodo, vendasPeriodo);
            ClientesNovos = novidades.ClientesNovos;
            ClientesRecuperados = novidades.ClientesRecuperados;
            ClientesInativos = novidades.ClientesInativos;
            CidadesNovas = novidades.CidadesNovas;
            EstadosNovos = novidades.EstadosNovos;
            RepresentantesNovos = novidades.RepresentantesNovos;
            // The block shows when at least one of the six lists has an item.
            ConquistasVisivel = ClientesNovos.Count > 0 || ClientesRecuperados.Count > 0 || ClientesInativos.Count > 0
                || CidadesNovas.Count > 0 || EstadosNovos.Count > 0 || RepresentantesNovos.Count > 0;
        }

        private void AtualizarRotulosUltimosMeses(IEnumerable<string> rotulos)
        {
            // The whole axis array is replaced, and the labels are materialized once.
            XVendasUltimosMeses = [new Axis { Labels = rotulos.ToList(), TextSize = 11 }];
        }

        /// <summary>
        /// Cumulative daily sales averaged over the three months before this one, day by day, as a
        /// dashed line: where the month "usually" stands on each day.
        /// </summary>
        ISeries SerieNosUltimosMeses(DateOnly primeiroDiaDoMes, DateOnly ultimoDiaDoMes, int strokeThickness, PathEffect effect)
        {
            const string escopo = "Últimos 3 meses";
            // The day count is inclusive, so 1 to 30 Apr gives 30.
            var dias = ultimoDiaDoMes.DayNumber - primeiroDiaDoMes.DayNumber + 1;

            // Goes back 1, 2 and 3 months from the first day. For example, 1 May gives April,
            // March and February, each ending the day before its next month starts.
            var meses = Enumerable.Range(1, 3).Select(i =>
            {
                var inicio = primeiroDiaDoMes.AddMonths(-i);
                return EvolucaoServices.GetEvolucaoAcumulada(_virtualDatabase, inicio, inicio.AddMonths(1).AddDays(-1), data => new(data, data), new Valor(_virtualDatabase))
                    .Select(x => x.valorAcumulado).ToArray();
            }).ToList();

            // For each day index, averages the three months' cumulative values. A shorter month
            // repeats its last value, and an empty month counts as 0 but still enters the average.
            // For example, index 30 (the 31st) uses February's index 27 when February has 28
            // values.
            var valores = Enumerable.Range(0, dias)
                .Select(dia => meses.Average(valoresMes => valoresMes.Length == 0 ? 0 : valoresMes[Math.Min(dia, valoresMes.Length - 1)]))
                .ToArray();

            return new LineSeries<double>
            {
                Name = escopo,
                Values = valores,
                Stroke = new SolidColorPaint
                {
                    Color = SKColor.Parse("#CC999999"),
                    StrokeCap = SKStrokeCap.Round,
                    StrokeThickness = strokeThickness,
                    PathEffect = effect
                },
                GeometryStroke = null,
                GeometrySize = 0,
                Fill = null,
                ZIndex = 0,
                GeometryFill = null,
                YToolTipLabelFormatter = _ => escopo,
                DataLabelsFormatter = value => $"{value.Coordinate.PrimaryValue:C}",
            };
        }

        /// <summary>
        /// The forecast as a dashed line from the month's total on its last day with sales up to
        /// the forecast on the month's last day; null (no series) without a forecast or once the
        /// month is over.
        /// </summary>
        ISeries? SeriePrevisaoMes(decimal? previsao, Periodo mes, DateOnly primeiroDiaDoMes, DateOnly ultimoDiaDoMes, int strokeThickness, PathEffect effect)
        {
            const string escopo = "Previsão";
            // PeriodoPermitido.Final is taken as the last day with data.
            var ultimoDiaComVendas = _virtualDatabase.PeriodoPermitido.Final;
            // Returns no line when there is no forecast, when the data already reaches the month's
            // end, or when the data ends before the month starts. These checks also make inicio
            // smaller than fim, so the division below never divides by zero.
            if (previsao is null || ultimoDiaComVendas >= ultimoDiaDoMes || ultimoDiaComVendas < primeiroDiaDoMes)
                return null;

            // LastOrDefault gives 0 when there are no values.
            var realizado = EvolucaoServices.GetEvolucaoAcumulada(_virtualDatabase, primeiroDiaDoMes, ultimoDiaComVendas, data => new(data, data), new Valor(_virtualDatabase))
                .Select(x => x.valorAcumulado).LastOrDefault();
            var inicio = ultimoDiaComVendas.DayNumber - primeiroDiaDoMes.DayNumber;
            var fim = ultimoDiaDoMes.DayNumber - primeiroDiaDoMes.DayNumber;
            // For example, for 1 to 30 Apr with data up to 10 Apr, inicio is 9 and fim is 29. A
            // forecast of 30000 with 10000 realized then gives a step of 1000 per day.
            var passo = ((double)previsao.Value - realizado) / (fim - inicio);

            return new LineSeries<double?>
            {
                Name = escopo,
                Values = Enumerable.Range(0, fim + 1).Select(dia => dia < inicio ? (double?)null : realizado + passo * (dia - inicio)).ToArray(),
                Stroke = new SolidColorPaint
                {
                    Color = SKColor.Parse(System.Windows.Application.Current.FindResource("DinheiroPositivo").ToString()!),
                    StrokeCap = SKStrokeCap.Round,
                    StrokeThickness = strokeThickness,
                    PathEffect = effect
                },
                GeometryStroke = null,
                GeometrySize = 0,
                Fill = null,
                ZIndex = 0,
                GeometryFill = null,
                YToolTipLabelFormatter = _ => escopo,
                DataLabelsFormatter = value => $"{value.Coordinate.PrimaryValue:C}",
            };
        }
    }
}
