/*
 * Builds the progress snapshot for a goal that is split by filter. Success is counted as how many
 * configured filters reached their own target, not as a money total. The main method checks the
 * response and finds the column type. It sums sales per entity name from the goal start up to the
 * earlier of the reference date and the deadline, and pairs each filter target with its total.
 * Status, percentages and counts come from those pairs. A chart of daily sales, flat target and
 * linear expected pace is added when the goal has started. Local functions capture `metaResponse`,
 * `virtualDatabase` and `data` instead of taking them as parameters.
 */
using PopupSelecao = ValraRen.Views.Controls.PopupSelecao;
using LiveChartsCore;
using LiveChartsCore.Drawing;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Painting;
using LiveChartsCore.SkiaSharpView.Painting.Effects;
using ValraRen.Helpers.Extensions;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Services.MetaServices;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Andamento;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using Cyreren.Services.Model;
using SkiaSharp;
using System.Windows;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.Factories
{
    /// <summary>
    /// Produces `MetaAndamentoValorFiltro` results in which the goal value is the number of filters
    /// and the achieved value is the number of filters whose target was met.
    /// </summary>
    public class MetaAndamentoValorFiltroFactory : MetaAndamentoFactory
    {
        /// <summary>
        /// Uses today's date as the reference date, so status, clamping and chart cut-off depend on
        /// when it is called.
        /// </summary>
        public MetaAndamento GetFromMetaResponse(MetaResponse metaResponse, Database virtualDatabase)
        {
            return GetFromMetaResponse(metaResponse, virtualDatabase, DateTime.Today.ToDateOnly());
        }

        /// <summary>
        /// `data` is the reference date: it decides the status, the prazo status, where the sales
        /// line stops and the end of the sales window.
        /// </summary>
        public MetaAndamento GetFromMetaResponse(MetaResponse metaResponse, Database virtualDatabase, DateOnly data)
        {
            ArgumentNullExceptionExtensions.ThrowIfNull(metaResponse, virtualDatabase);

            // Checked before any database work, because both `quantidadeFiltros` and
            // `AplicarRealizado` read `Filtros.Filtros` directly.
            if (metaResponse.Filtros == null)
            {
                throw new Exception("Configuração de filtros obrigatória");
            }

            // Only by-filter goals carry the per-filter targets this factory reads; any other
            // segmentation throws instead of producing a misleading result.
            if (metaResponse.Segmentacao != eSegmentacaoMeta.PorFiltro)
            {
                throw new Exception("Segmentação de meta incorreta");
            }

            decimal valorRealizado = GetValorRealizado();
            (List<ISeries> Series, List<Axis> XAxes, List<Axis> YAxes, List<Periodo> Periodos)? grafico = GetGraficoValores();

            // This count becomes `ValorMeta`; with zero filters the percentage below falls back to
            // 0 and the status check treats the goal as reached once it has started.
            int quantidadeFiltros = metaResponse.Filtros.Filtros.Count;

            // Takes the first `Tipo` whose column matches the configured filter type and throws if
            // none exists, so sales are never totalled against an unknown column.
            Tipo tipoFiltro = virtualDatabase.Tipos.FirstOrDefault(x => x.TipoColuna == metaResponse.Filtros.TipoFiltro) ?? throw new Exception("Tipo de filtro não encontrado");

            List<MetaFiltroRealizado> filtrosRealizado = AplicarRealizado(tipoFiltro.TipoColuna);

            // Only entries whose `MetaAtingida` is exactly true are counted toward the achieved
            // value.
            int quantidadeFiltrosMetaAtingida = filtrosRealizado.Count(x => x.MetaAtingida == true);

            // Values are counts, not currency: with 4 filters and 3 met, `PercentualValorAtingido`
            // is 0.75 (a fraction, not 75), `ValorRealizado` is 3 and `ValorPendente` is 1. The
            // chart fields stay null when `GetGraficoValores` returns null.
            return new MetaAndamentoValorFiltro(tipoFiltro)
            {
                // Meta
                ID = metaResponse.ID,
                Nome = metaResponse.Nome,
                Status = GetStatus(quantidadeFiltros, quantidadeFiltrosMetaAtingida),
                // % total da meta alcançada.
                PercentualValorAtingido = quantidadeFiltros == 0 ? 0 : Convert.ToSingle(Convert.ToSingle(quantidadeFiltrosMetaAtingida) / quantidadeFiltros),
                // Valor da meta.
                ValorMeta = quantidadeFiltros,
                // Total dos filtros alcançados (qtd de vendedores que acertaram a meta).
                ValorRealizado = quantidadeFiltrosMetaAtingida,
                // Valor pendente.
                ValorPendente = quantidadeFiltros - quantidadeFiltrosMetaAtingida,
                // Data inicial
                DataInicio = metaResponse.DataInicio,
                // Prazo
                Prazo = metaResponse.DataFim,
                // % do prazo já alcançado
                PercentualPrazoAtingido = MetaAndamentoFactory.GetPercentualPrazoAtingido(metaResponse, data),
                // Dias restantes
                DiasParaPrazoFinal = data.DiasAte(metaResponse.DataFim),
                StatusPrazo = data < metaResponse.DataInicio ? eStatusPrazo.NaoIniciado : data <= metaResponse.DataFim ? eStatusPrazo.EmAndamento : eStatusPrazo.Finalizado,

                // Progresso progresso acumulado (gráfico)
                GraficoSeries = grafico?.Series,
                GraficoXAxes = grafico?.XAxes,
                GraficoYAxes = grafico?.YAxes,

                // Configuração
                AcessoRestrito = metaResponse.Restrito,
                UsuarioClienteID = metaResponse.UsuarioClienteID,
                UsuarioClienteNome = metaResponse.UsuarioClienteNome,

                // Extras
                NomesPeriodos = grafico?.Periodos.Select(x => x.ToString()).ToList(),
                Observacoes = metaResponse.Observacoes,
                Filtros = filtrosRealizado,
                TipoColunaFiltro = virtualDatabase.Tipos.FirstOrDefault(tipo =>
                tipo.TipoColuna == tipoFiltro.TipoColuna),
            };

            // Yields one entry per configured filter, in configuration order, pairing its target
            // `Valor` with the summed sales found under the same name.
            List<MetaFiltroRealizado> AplicarRealizado(eTipo tipoColuna)
            {

                // The window ends at the earlier of the reference date and the deadline. For a
                // goal ending on the 31st, a reference date of the 10th sums sales up to the 10th,
                // and any date after the 31st stops at the 31st.
                Dictionary<string, decimal> realizadoPorFiltro = GetDicionarioFiltroComValor(tipoColuna, metaResponse.DataInicio, data < metaResponse.DataFim ? data : metaResponse.DataFim);

                // A filter whose name has no sales total gets a realized value of zero rather than
                // being dropped. Two filters with the same name each receive the full total for
                // that name.
                return metaResponse.Filtros.Filtros.Select(filtro => new MetaFiltroRealizado()
                {
                    NomeFiltro = filtro.Filtro,
                    Meta = filtro.Valor,
                    Realizado = realizadoPorFiltro.ContainsKey(filtro.Filtro) ? realizadoPorFiltro[filtro.Filtro] : decimal.Zero,
                }).ToList();
            }


            // Grouping by `Nome` before `ToDictionary` keeps entities with equal names from
            // causing a duplicate-key exception. The resulting lookup uses the default
            // case-sensitive string comparison.
            Dictionary<string, decimal> GetDicionarioFiltroComValor(eTipo tipoColuna, DateOnly dataInicial, DateOnly dataFinal)
            {
                // Criação do objeto responsável por calcular o total das vendas.
                Valor valorElemento = new(virtualDatabase);

                // Totals are keyed by entity name and matched to the configured filter text, so a
                // filter only picks up sales when its text equals an entity name exactly.
                // Entities that share a name add up under it, as the wizard lists each name once.
                IElementoFiltro elementoFiltro = ElementoFactory.GetElementoFiltro(SelecaoHelpers.GetTipoRelatorioFromTipoColuna(tipoColuna), virtualDatabase);

                // Cálculo do total das vendas dos elementos fornecidos.
                return valorElemento.GetTotalPorEntidade(elementoFiltro, dataInicial, dataFinal, true)
                    .GroupBy(x => x.Key.Nome)
                    .ToDictionary(g => g.Key, g => g.Sum(x => Convert.ToDecimal(x.Value)));

            } 
            
            (List<ISeries> Series, List<Axis> XAxes, List<Axis> YAxes, List<Periodo> Periodos)? GetGraficoValores()
            {
                // No chart before the goal starts, which also leaves `NomesPeriodos` null on the
                // result.
                if (metaResponse.DataInicio > data)
                {
                    return null;
                }

                // Busca evolução de vendas.
                IEnumerable<(Periodo Periodo, decimal Valor)> evolucao = GetEvolucaoVendas();

                // An empty evolution also ends here, which guarantees a non-zero period count for
                // the division in `GetSerieEsperado`.
                if (evolucao == null || !evolucao.Any())
                {
                    return null;
                }

                // Gera as séries para os gráficos.
                LineSeries<decimal> seriesVendas = GetSerieVendas(evolucao);
                // The meta and expected series read `evolucao` from this enclosing scope rather
                // than taking it as a parameter.
                LineSeries<decimal> seriesMeta = GetSerieMeta();
                LineSeries<decimal> seriesEsperado = GetSerieEsperado();

                // Gera os eixos.
                List<Axis> xAxes = GetXAxes();
                List<Axis> yAxes = GetYAxes();

                // Períodos.
                List<Periodo> periodos = evolucao.Select(x => x.Periodo).ToList();

                // List order is vendas, esperado, meta, while drawing depth comes from `ZIndex`:
                // sales (2) are drawn over meta (1), and both are drawn over expected (-999).
                return (new List<ISeries>() { seriesVendas, seriesEsperado, seriesMeta }, xAxes, yAxes, periodos)!;

                IEnumerable<(Periodo Periodo, decimal Valor)> GetEvolucaoVendas()
                {
                    Valor calculoDeValor = new(virtualDatabase);

                    // Covers the whole goal span from `DataInicio` to `DataFim`, regardless of the
                    // reference date. The selector passes the same date as both arguments of
                    // `Periodo`.
                    return EvolucaoServices.GetEvolucao(virtualDatabase, metaResponse.DataInicio, metaResponse.DataFim, data => new Periodo(data, data), calculoDeValor, true, true);
                }

                // Only periods ending on or before the reference date are plotted, so the sales
                // line stops at that date while the meta and expected lines span every period. The
                // stroke colour comes from the application resource `CorPadrao`, so this needs a
                // running WPF application holding that key. The fill fades vertically from alpha
                // 150 to 20.
                LineSeries<decimal> GetSerieVendas(IEnumerable<(Periodo Periodo, decimal Valor)> evolucao)
                {
                    return new LineSeries<decimal>
                    {
                        Name = "Vendas",
                        Values = evolucao.Where(x => x.Periodo.Final <= data).Select(x => x.Valor).ToArray(),
                        Stroke = new SolidColorPaint
                        {
                            StrokeThickness = 3f,
                            Color = SKColor.Parse(Application.Current.FindResource("CorPadrao").ToString()!)
                        },
                        GeometryFill = null,
                        Fill = new LinearGradientPaint(new SKColor(1, 186, 239, 150), new SKColor(1, 211, 239, 20), new SKPoint(0, 0), new SKPoint(0, 1)),
                        GeometrySize = 0,
                        LineSmoothness = 0,
                        ZIndex = 2,
                        YToolTipLabelFormatter = value => "Vendas",
                        DataLabelsFormatter = value => value.Coordinate.PrimaryValue.ToString("C")
                    };
                }

                LineSeries<decimal> GetSerieMeta()
                {
                    int espessuraDeLinha = 2;

                    // With a 2-pixel stroke the dash pattern is 6 pixels drawn and 6 pixels
                    // skipped.
                    DashEffect dashEffect = new([3 * espessuraDeLinha, 3 * espessuraDeLinha], 0);

                    // A flat line repeating the goal's money value once per period, so it has the
                    // same number of points as the X axis.
                    return new LineSeries<decimal>
                    {
                        Name = "Meta",
                        Values = Enumerable.Repeat(metaResponse.Valor, evolucao.Count()).ToList(),
                        Stroke = new SolidColorPaint
                        {
                            Color = SKColor.Parse("#15CB9A"),
                            StrokeCap = SKStrokeCap.Round,
                            StrokeThickness = espessuraDeLinha,
                            PathEffect = dashEffect
                        },
                        GeometryStroke = null,
                        GeometrySize = 0,
                        GeometryFill = null,
                        Fill = null,
                        ZIndex = 1,
                        DataPadding = new LvcPoint(0, 0),
                        YToolTipLabelFormatter = value => "Meta",
                        DataLabelsFormatter = value => value.Coordinate.PrimaryValue.ToString("C")
                    };
                }

                LineSeries<decimal> GetSerieEsperado()
                {
                    // Espessura de linha.
                    int espessuraDeLinha = 2;

                    // Espaço e tamanho do tracejado.
                    DashEffect dashEffect = new([3 * espessuraDeLinha, 3 * espessuraDeLinha], 0);

                    // Quantidade de períodos.
                    int quantidadeDeValores = evolucao.Count();

                    // The division is safe because an empty evolution returns earlier. For a goal
                    // `Valor` of 1000 over 4 periods, the increment is 250 and the values are 250,
                    // 500, 750, 1000, ending exactly on the target at the last period.
                    decimal metaIncrementoPorPeriodo = metaResponse.Valor / quantidadeDeValores;

                    return new LineSeries<decimal>
                    {
                        Name = "Esperado",
                        Values = Enumerable.Range(0, quantidadeDeValores).Select(x => metaIncrementoPorPeriodo * (x + 1)).ToList(),
                        Stroke = new SolidColorPaint
                        {
                            Color = SKColor.Parse("#F2BD45"),
                            StrokeCap = SKStrokeCap.Round,
                            StrokeThickness = espessuraDeLinha,
                            PathEffect = dashEffect
                        },
                        GeometryStroke = null,
                        GeometrySize = 0,
                        GeometryFill = null,
                        Fill = null,
                        ZIndex = -999,
                        DataPadding = new LvcPoint(0, 0),
                        YToolTipLabelFormatter = value => "Esperado",
                        DataLabelsFormatter = value => value.Coordinate.PrimaryValue.ToString("C")
                    };
                }

                List<Axis> GetXAxes()
                {
                    // Eixos.
                    List<Axis> XAxes =
                    [
                        new Axis
                        {
                            // One label per evolution period is assigned even though the axis is
                            // hidden. Colours and font come from the `TextoSecundario`, `Bold` and
                            // `Borda` application resources.
                            Labels = evolucao.Select(x => x.Periodo.ToShortString()).ToArray(),
                            LabelsPaint = new SolidColorPaint
                            {
                                Color = SKColor.Parse(Convert.ToString(Application.Current.FindResource("TextoSecundario"))!),
                                FontFamily = Application.Current.FindResource("Bold").ToString(),
                                IsAntialias = false,
                            },
                            TextSize = 11,
                            IsVisible = false,
                            SeparatorsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda"))!))
                        }
                    ];

                    return XAxes;
                }

                List<Axis> GetYAxes()
                {
                    // Eixos.
                    List<Axis> YAxes =
                    [
                        new Axis
                        {
                            // Y values are formatted with the `FormatoTotal` of the value element,
                            // so the axis matches how monetary totals are shown elsewhere.
                            Labeler = ElementoFactory.GetElemento(PopupSelecao.eTipoSelecao.Valor, virtualDatabase).FormatoTotal,
                            TextSize = 11,
                            SeparatorsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda"))!))
                        }
                    ];

                    return YAxes;
                }

            }

            decimal GetValorRealizado()
            {
                DateOnly dataFinal = data < metaResponse.DataFim ? data : metaResponse.DataFim;

                return virtualDatabase.TodasVendas
                       .Join(virtualDatabase.TodasVendasProduto,
                           venda => venda.ID, vendaProduto => vendaProduto.VendaID,
                           (venda, vendaProduto) => new { venda, vendaProduto })
                       .Where(a => a.venda.Emissao >= metaResponse.DataInicio && a.venda.Emissao <= dataFinal)
                       .Select(a => a.vendaProduto.Valor)
                       .Sum();
            }

            // The checks run in order, so an early, fully met goal is reported as `Atingida` even
            // before its deadline. For example, 3 filters met out of 3 gives `Atingida`. 2 out of
            // 3 gives `EmAndamento` up to and including `DataFim`, and `NaoAlcancada` after it.
            eStatusMeta GetStatus(int quantidadeDeFiltros, int quantidadeFiltrosMetaAtingida)
            {
                if (data < metaResponse.DataInicio)
                {
                    return eStatusMeta.NaoIniciada;
                }
                else if (quantidadeFiltrosMetaAtingida >= quantidadeDeFiltros)
                {
                    return eStatusMeta.Atingida;
                }
                else if (data <= metaResponse.DataFim)
                {
                    return eStatusMeta.EmAndamento;
                }
                else
                {
                    return eStatusMeta.NaoAlcancada;
                }
            }
        }
    }
}
