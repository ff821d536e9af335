/*
 * A WPF user control that turns rows of values per calendar period into a LiveCharts line chart, a
 * legend and per-period totals, all exposed as bindable properties. A caller passes the rows,
 * periods, database and selection types to the five-argument AtualizaGrafico, which keeps them in
 * fields. The parameterless overload then rebuilds the axes, series and legend from those fields,
 * and it runs again whenever the number of top items changes. The Carregando flag starts true, so
 * loading the saved item count on Loaded neither rebuilds nor re-saves preferences until the first
 * full update has run.
 */
using PopupSelecao = ValraRen.Views.Controls.PopupSelecao;
using LiveChartsCore;
using LiveChartsCore.Drawing;
using LiveChartsCore.Kernel;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Drawing;
using LiveChartsCore.SkiaSharpView.Painting;
using PropertyChanged;
using ValraRen.Helpers;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using SkiaSharp;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ValraRen.Views.Modulos.Historico.LinhaDoTempo.Visualizacoes
{
    /// <summary>
    /// Interação lógica para Grafico.xaml
    /// </summary>
    public partial class Grafico : UserControl, INotifyPropertyChanged
    {
        #region Atributos

        /// <summary>
        /// These fields hold the arguments of the last five-argument AtualizaGrafico call. The
        /// parameterless overload reads only these, so it needs that call to have happened first.
        /// </summary>
        private List<ElementoEvolucaoDetalhada> _linhas;
        private List<Cyreren.Helpers.Datas.PeriodoCalendario> _periodos;
        private VirtualDatabase.DataModel.Database _virtualDatabase;
        private Controls.PopupSelecao.eTipoSelecao _tipoValor;
        private Controls.PopupSelecao.eTipoSelecao _tipoPeriodo;

        #endregion

        #region Construtor

        public Grafico()
        {
            // LiveCharts.Configure is global, so every new instance registers the
            // GraficoValorPercentual mapping again.
            ConfiguraGraficoMapper();

            InitializeComponent();
        }

        #endregion

        #region Propriedades

        /// <summary>
        /// Both CarregaSeries and CarregaItensLegenda index this palette by rank i, so a line and
        /// its legend entry share a color. It holds 15 entries, which is the largest count offered
        /// by GetTopItens.
        /// </summary>
        [DoNotNotify]
        private SKColor[] _colors = [
            new SKColor(1, 186, 239),
            new SKColor(240, 67, 24),
            new SKColor(240, 179, 24),
            new SKColor(67, 110, 232),
            new SKColor(12, 240, 164),
            new SKColor(47, 240, 0),
            new SKColor(147, 24, 240),
            new SKColor(240, 37, 24),
            new SKColor(67, 232, 134),
            new SKColor(216, 240, 12),
            new SKColor(210, 0, 240),
            new SKColor(240, 227, 24),
            new SKColor(24, 240, 59),
            new SKColor(232, 67, 103),
            new SKColor(89, 12, 240),
        ];

        public bool PossuiResultado { get; private set; } = false;

        /// <summary>
        /// Set from _progresso_ProgressChanged.
        /// </summary>
        public double Progresso { get; set; } = 0;

        /// <summary>
        /// True from construction until the first rebuild finishes, and true again during each
        /// rebuild.
        /// </summary>
        public bool Carregando { get; private set; } = true;

        public int QuantidadeItensGrafico { get; set; }

        /// <summary>
        /// Each read builds a new list through GetTopItens.
        /// </summary>
        public List<TopItem> TopItens => GetTopItens();

        /// <summary>
        /// False when there are more than 80 periods. In that case AtualizaGrafico skips building
        /// the chart.
        /// </summary>
        public bool GraficoPermitido { get; set; } = true;

        public ISeries[] Series { get; set; }

        public List<Axis> XAxes { get; set; }

        public List<Axis> YAxes { get; set; }

        /// <summary>
        /// Holds one formatted total per period, in ascending period order.
        /// </summary>
        public string[] TotaisFormatados { get; set; }

        public SolidColorBrush CorValorGrafico { get; set; }

        public string NomeTipoValor { get; private set; }

        public List<ItemLegenda> ItensLegenda { get; set; }

        #endregion

        #region Eventos

        /// <summary>
        /// Runs when QuantidadeItensGrafico changes. While Carregando is true, such as during the
        /// initial preference load, it neither rebuilds nor saves.
        /// </summary>
        public void OnQuantidadeItensGraficoChanged()
        {
            if (Carregando) return;

            AtualizaGrafico();
            SalvaPreferencias();
        }

        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

        #region Controles

        private void _progresso_ProgressChanged(object sender, double e)
        {
            Progresso = e;
        }

        #region UserControl

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Setting QuantidadeItensGrafico here triggers the change handler, but Carregando is
            // still true at this point, so nothing is rebuilt.
            CarregaPreferencias();
        }

        #endregion

        #endregion

        #region Preferências

        private void CarregaPreferencias()
        {
            var preferencias = Preferencias.GetPreferencias();

            QuantidadeItensGrafico = preferencias.Evolucao_LinhaDoTempo_QuantidadeItensGrafico;
        }

        private void SalvaPreferencias()
        {
            var preferencias = Preferencias.GetPreferencias();

            preferencias.Evolucao_LinhaDoTempo_QuantidadeItensGrafico = QuantidadeItensGrafico;

            preferencias.Salvar();
        }

        #endregion

        #region Configurações iniciais

        private void ConfiguraGraficoMapper()
        {
            // Each point becomes a coordinate whose x is its index in the values array, whose y is
            // Valor and whose third value is Percentual. For example, the third point with value
            // 250 and share 0.25 maps to (2, 250, 0.25).
            LiveChartsCore.LiveCharts.Configure(config =>
                config
                    .HasMap<GraficoValorPercentual>((valor, index) =>
                        new LiveChartsCore.Kernel.Coordinate(index, valor.Valor, Convert.ToDouble(valor.Percentual)))
            );
        }

        #endregion

        #region Carregamento de informações

        public void AtualizaGrafico(
            List<ElementoEvolucaoDetalhada> linhas,
            List<Cyreren.Helpers.Datas.PeriodoCalendario> periodos,
            VirtualDatabase.DataModel.Database virtualDatabase,
            Controls.PopupSelecao.eTipoSelecao tipoValor,
            Controls.PopupSelecao.eTipoSelecao tipoPeriodo
        )
        {
            _linhas = linhas;
            _periodos = periodos;
            _virtualDatabase = virtualDatabase;
            _tipoValor = tipoValor;
            _tipoPeriodo = tipoPeriodo;

            // Resolved once per full update, from the same element type that later supplies the
            // Y-axis formatter.
            NomeTipoValor = ElementoFactory.GetElemento(_tipoValor, virtualDatabase)!.NomePlural;

            AtualizaGrafico();
        }

        public void AtualizaGrafico()
        {
            void CarregaCorValorGrafico()
            {
                // Elements whose type is decimal get the DinheiroPositivo brush. All other
                // elements use black.
                CorValorGrafico = ElementoFactory.GetElemento(_tipoValor, _virtualDatabase).Type == typeof(decimal)
                    ? (SolidColorBrush)FindResource("DinheiroPositivo")
                    : Brushes.Black;
            }

            void CarregaLabels(IList<Cyreren.Helpers.Datas.PeriodoCalendario> periodos)
            {
                XAxes = new List<Axis>
                {
                    new Axis
                    {
                        // One label per entry of _periodos, kept in the order it was passed in.
                        Labels = periodos.Select(x => x.ToString()).ToArray(),
                        LabelsPaint = new SolidColorPaint
                        {
                            Color = SKColor.Parse(Convert.ToString(FindResource("TextoSecundario"))!),
                            FontFamily = FindResource("DemiBold").ToString(),
                            IsAntialias = true
                        },
                        TextSize = 11d,
                        LabelsRotation = -15
                    }
                };

                YAxes =
                [
                    new Axis
                    {
                        // Y-axis values are formatted with the element's FormatoTotal, the same
                        // formatter used for totals and data labels.
                        Labeler = ElementoFactory.GetElemento(_tipoValor, _virtualDatabase).FormatoTotal,
                        TextSize = 11d,
                        LabelsPaint = new SolidColorPaint
                        {
                            Color = SKColor.Parse(Convert.ToString(FindResource("TextoSecundario"))!),
                            FontFamily = FindResource("Bold").ToString(),
                            IsAntialias = true,
                        },
                        SeparatorsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda"))!))
                    }
                ];
            }

            void CarregaSeries(int maximoLinhas)
            {
                var formatter = ElementoFactory.GetElemento(_tipoValor, _virtualDatabase).FormatoTotal;

                // The periods come from PeriodoHelpers and are sorted ascending. The totals and
                // the per-point shares are indexed by this order, not by _periodos.
                var periodosOrdenados = PeriodoHelpers
                    .GetPeriodosSelecionados(_tipoPeriodo, _virtualDatabase)
                    .OrderBy(periodo => periodo)
                    .ToList();

                // Each total sums every row, not just the top ones shown. So with rows A=30, B=10
                // and C=60 in a period, a top-2 chart still shows A at a share of 0.3.
                var totais = periodosOrdenados
                    .Select(periodo => _linhas.Sum(linha => linha.Valores[periodo]))
                    .ToArray();

                TotaisFormatados = totais.Select(x => formatter(Convert.ToDouble(x))).ToArray();

                IEnumerable<ISeries> series = _linhas
                    .OrderByDescending(x => x.ValorTotal)
                    .Take(maximoLinhas)
                    .Select((serie, i) =>
                    {
                        // The x-th value of a row is paired with totais[x], so Valores must
                        // enumerate in the same ascending period order. A zero total gives a share
                        // of 0 instead of dividing by zero; for example, 40 out of 160 gives 0.25.
                        var valores = serie.Valores.Select(x => x.Value).Select((valor, x) =>
                            new GraficoValorPercentual(
                                Convert.ToDouble(valor),
                                (float)(totais[x] == decimal.Zero ? decimal.Zero : valor / totais[x])
                            )
                        ).ToArray();

                        // Tooltips show the entity name, and data labels format the point's Y
                        // value with the element formatter.
                        return new LineSeries<GraficoValorPercentual>
                        {
                            Name = serie.Entidade.Nome,
                            Fill = null,
                            GeometryStroke = null,
                            LineSmoothness = 0.5,
                            Stroke = new SolidColorPaint(_colors[i], 2),
                            GeometryFill = new SolidColorPaint(_colors[i], 1),
                            GeometrySize = 10,
                            ZIndex = 2,
                            Values = valores,
                            YToolTipLabelFormatter = value => serie.Entidade.Nome,
                            DataLabelsFormatter = value => formatter(value.Coordinate.PrimaryValue)
                        };
                    });

                Series = series.ToArray();
            }

            void CarregaItensLegenda(int maximoLinhas)
            {
                // The grand total is summed over all rows, so the legend percentages are shares of
                // everything, not only of the items shown.
                var valorTotal = _linhas.Sum(linha => linha.ValorTotal);

                // The ordering and Take match CarregaSeries, so rank i picks the same row and the
                // same color in both places.
                ItensLegenda = _linhas
                    .OrderByDescending(x => x.ValorTotal)
                    .Take(maximoLinhas)
                    .Select((serie, i) => new ItemLegenda
                    {
                        Texto = serie.Entidade.Nome,
                        Cor = new SolidColorBrush(Color.FromRgb(_colors[i].Red, _colors[i].Green, _colors[i].Blue)),
                        Percentual = Convert.ToSingle(valorTotal == decimal.Zero ? decimal.Zero : serie.ValorTotal / valorTotal)
                    })
                    .ToList();
            }

            // Set during the rebuild so that property changes made by the rebuild itself do not
            // re-enter the change handler.
            Carregando = true;

            // With more than 80 periods, only the flag changes. Series, axes, totals and legend
            // keep their previous values.
            if (_periodos.Count > 80)
            {
                GraficoPermitido = false;
            }
            else
            {
                GraficoPermitido = true;

                CarregaCorValorGrafico();
                CarregaLabels(_periodos);
                CarregaSeries(QuantidadeItensGrafico);
                CarregaItensLegenda(QuantidadeItensGrafico);
            }

            Carregando = false;
        }

        #endregion

        #region Outros métodos

        private List<TopItem> GetTopItens()
        {
            // These Quantidade values are the counts a user can pick. The largest, 15, matches the
            // size of _colors.
            return
            [
                new TopItem { Quantidade = 3, Texto = "3 maiores" },
                new TopItem { Quantidade = 5, Texto = "5 maiores" },
                new TopItem { Quantidade = 10, Texto = "10 maiores" },
                new TopItem { Quantidade = 15, Texto = "15 maiores" }
            ];
        }
        #endregion
    }
}
