/*
 * Shows a WPF column chart of client openings per period and turns a click on a column into a
 * request for a new tab listing the clients opened in that period. The constructor builds one
 * series bound to an observable point collection, plus the Y axis. Each time Parametros is
 * assigned, the point collection is updated in place and the X axis labels are rebuilt. The sorted
 * per-period totals kept by that load are what the click handler reads through the clicked point's
 * X value. The new page is handed to whoever listens to AdicionarAba.
 */
using LiveChartsCore;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Painting;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.AberturasEPerdas.HistoricoAtividade;
using ValraRen.Views.Modulos.Historico.EvolucaoVendas;
using ValraRen.Views.Pagina;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using SkiaSharp;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using Aplicacao = System.Windows.Application;

namespace ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes.Controles.Grafico
{
    public partial class GraficoControl : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// The change callback reloads the chart every time a new Parametros value is assigned. The
        /// default is null, and LoadGrafico does nothing while the value is null.
        /// </summary>
        public static readonly DependencyProperty ParametrosProperty = DependencyProperty.Register(nameof(Parametros), typeof(ParametrosGrafico), typeof(GraficoControl), new FrameworkPropertyMetadata(null, OnPropriedadeChanged));

        public ParametrosGrafico? Parametros { get { return (ParametrosGrafico?)GetValue(ParametrosProperty); } set { SetValue(ParametrosProperty, value); } }

        /// <summary>
        /// Turning data labels on widens DistanciaEntreValores before the change is announced, so
        /// bindings see both values already updated.
        /// </summary>
        public bool ShowDataLabels { get { return _showDataLabels; } set { if (_showDataLabels == value) return; _showDataLabels = value; OnShowDataLabelsChanged(); OnPropertyChanged(); } } bool _showDataLabels;
        /// <summary>
        /// True gives 5 and false gives 1.
        /// </summary>
        public void OnShowDataLabelsChanged() { DistanciaEntreValores = ShowDataLabels ? 5 : 1; }

        /// <summary>
        /// Starts at 1, which matches ShowDataLabels starting as false.
        /// </summary>
        public double DistanciaEntreValores { get { return _distanciaEntreValores; } set { if (_distanciaEntreValores == value) return; _distanciaEntreValores = value; OnPropertyChanged(); } } private double _distanciaEntreValores = 1;
        public ISeries[] Series { get { return _series; } set { if (Equals(_series, value)) return; _series = value; OnPropertyChanged(); } } ISeries[] _series = null!;
        public List<Axis> XAxes { get { return _xAxes; } set { if (Equals(_xAxes, value)) return; _xAxes = value; OnPropertyChanged(); } } List<Axis> _xAxes = null!;
        public List<Axis> YAxes { get { return _yAxes; } set { if (Equals(_yAxes, value)) return; _yAxes = value; OnPropertyChanged(); } } List<Axis> _yAxes = null!;

        /// <summary>
        /// Becomes true after the first load that has parameters and is not set back to false
        /// anywhere in this class.
        /// </summary>
        public bool GraficoCarregado { get { return _graficoCarregado; } set { if (_graficoCarregado == value) return; _graficoCarregado = value; OnPropertyChanged(); } } bool _graficoCarregado;
        /// <summary>
        /// This same collection is the series' Values, so LoadGrafico edits it in place rather than
        /// replacing it.
        /// </summary>
        ObservableCollection<LiveChartsCore.Defaults.ObservablePoint> _valores = null!;
        /// <summary>
        /// Per-period totals sorted by Periodo; position i matches the point whose X is i, which is
        /// how the click handler finds the period.
        /// </summary>
        IList<AberturasPorPeriodo> _aberturasPorPeriodo = null!;

        /// <summary>
        /// Gives an empty string while there are no parameters, and null for period types that
        /// GetDescricaoDetalhamento does not map.
        /// </summary>
        public string? DescricaoDetalhamento { get { if (Parametros != null) return GetDescricaoDetalhamento(Parametros.TipoPeriodo); return ""; } }
        public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;
        public event PropertyChangedEventHandler? PropertyChanged;
        static void OnPropriedadeChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e) { (dependencyObject as GraficoControl)?.LoadGrafico(); }

        public GraficoControl()
        {
            InitializeComponent();
            // Runs after InitializeComponent so FindResource can resolve the colour keys. It also
            // creates _valores, which LoadGrafico fills.
            IniciaGrafico();
        }

        protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        void IniciaGrafico()
        {
            ISeries GetSerie()
            {
                var serie = new LiveChartsCore.SkiaSharpView.ColumnSeries<LiveChartsCore.Defaults.ObservablePoint>
                {
                    Name = "Valor",
                    Values = _valores,
                    Padding = 1,
                    MaxBarWidth = 200,
                    Fill = new LiveChartsCore.SkiaSharpView.Painting.LinearGradientPaint(
                                new[]
                                {
                                    new SkiaSharp.SKColor(32, 191, 85, 240),
                                    new SkiaSharp.SKColor(67, 225, 142, 220),
                                },
                                new SkiaSharp.SKPoint(0, 0),
                                new SkiaSharp.SKPoint(0, 1)),
                    YToolTipLabelFormatter = (value) => $"{Parametros!.TodosOsPeriodos[value.Index]}",
                    DataLabelsFormatter = (value) => $"{value.Coordinate.PrimaryValue:N0}",
                    DataLabelsPaint = new SolidColorPaint
                    {
                        Color = SKColor.Parse(Convert.ToString(FindResource("TextoSecundario"))),
                        IsAntialias = true
                    },
                    DataLabelsSize = 12,
                    DataLabelsPosition = LiveChartsCore.Measure.DataLabelsPosition.Right,
                };
                // A click on a column opens the detail tab through Series_DataPointerDown.
                serie.DataPointerDown += Series_DataPointerDown;
                return serie;
            }

            // Must be assigned before GetSerie runs, otherwise the series would capture a null
            // Values reference.
            _valores = [];

            Series =
            [
                GetSerie()
            ];

            YAxes = new List<Axis>()
            {
                new Axis
                {
                    // Setting TextSize to 0 hides the Y labels. MinLimit 0 keeps the bars starting
                    // at zero.
                    Labeler = (numero) => numero.ToString("N0"),
                    TextSize = 0,
                    MinLimit = 0,
                    SeparatorsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(Aplicacao.Current.FindResource("Borda")))),
                    LabelsPaint = new SolidColorPaint
                    {
                        Color = SKColor.Parse(Convert.ToString(FindResource("TextoSecundario"))),
                        IsAntialias = true
                    }
                }
            };
        }

        void LoadGrafico()
        {
            if (Parametros == null) return;
            var todosOsPeriodos = Parametros.TodosOsPeriodos;
            var aberturas = Parametros.Aberturas;

            void CarregaSerie()
            {
                // Sorting by Periodo fixes the index-to-period mapping. ToArray stops the join
                // from being re-run on each access.
                _aberturasPorPeriodo = GetAberturasPorPeriodo().OrderBy(x => x.Periodo).ToArray();

                // Existing points keep their X and only get a new Y; extra periods are appended
                // with X = i. Example: with 5 old points and 7 totals, indices 0 to 4 are updated
                // and points 5 and 6 are added.
                for (int i = 0; i < _aberturasPorPeriodo.Count; i++)
                {
                    if (i < _valores.Count)
                    {
                        _valores[i].Y = _aberturasPorPeriodo[i].Aberturas;
                    }
                    else
                    {
                        _valores.Add(new LiveChartsCore.Defaults.ObservablePoint(i, _aberturasPorPeriodo[i].Aberturas));
                    }
                }

                // Trims leftover points when there are fewer periods now. Example: with 5 old
                // points and 3 totals, the last two are removed.
                while (_aberturasPorPeriodo.Count < _valores.Count)
                {
                    _valores.RemoveAt(_valores.Count - 1);
                }
            }

            void CarregaLabels()
            {
                List<Axis> axis = [ new Axis()
                    {
                        Labels = todosOsPeriodos.Select(x => x.ToShortString()).ToArray(),
                        LabelsPaint = new SolidColorPaint
                        {
                            Color = SKColor.Parse(Convert.ToString(FindResource("TextoSecundario"))),
                            IsAntialias = true
                        },
                        TextSize = 11,
                        LabelsRotation = -15,
                        Padding = new(0, 10, 0, 0),
                        NamePadding =new(0, 10, 0, 0),
                        SeparatorsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(Aplicacao.Current.FindResource("Borda"))))
                    }];

                XAxes = axis;
            }

            // Left-joins every period with its openings so periods without data still appear.
            // DefaultIfEmpty yields a null, which the sum counts as 0. Example: periods Jan and
            // Feb with openings Jan 3 and Jan 2 give Jan 5 and Feb 0.
            IEnumerable<AberturasPorPeriodo> GetAberturasPorPeriodo()
            {
                return from periodo in todosOsPeriodos
                       join abertura in aberturas on periodo equals abertura.Periodo into aberturasDoPeriodo
                       from final in aberturasDoPeriodo.DefaultIfEmpty()
                       group final by periodo into g
                       select new AberturasPorPeriodo
                       {
                           Periodo = g.Key,
                           Aberturas = g.Sum(x => x?.Aberturas ?? 0)
                       };
            }

            // The axis is replaced before the points change, and GraficoCarregado is raised only
            // after both steps.
            CarregaLabels();
            CarregaSerie();

            GraficoCarregado = true;
        }

        /// <summary>
        /// Maps Mes to 12, Bimestre to 6 and Trimestre to 4; every other period type gives 0.
        /// </summary>
        double GetMinStepFromPeriodo(eTipoSelecao tipoPeriodo)
        {
            switch (tipoPeriodo)
            {
                case eTipoSelecao.Dia: return 0;
                case eTipoSelecao.Semana: return 0;
                case eTipoSelecao.Mes: return 12;
                case eTipoSelecao.Bimestre: return 6;
                case eTipoSelecao.Trimestre: return 4;
                case eTipoSelecao.Semestre: return 0;
                default: return 0;
            }
        }

        /// <summary>
        /// Semana and Mes give "Visualizar dias"; Bimestre, Semestre, Trimestre and Ano give
        /// "Visualizar meses"; Dia and any other type give null.
        /// </summary>
        string? GetDescricaoDetalhamento(eTipoSelecao tipoPeriodo)
        {
            string descricaoDetalhamento;

            switch (tipoPeriodo)
            {
                case eTipoSelecao.Semana: descricaoDetalhamento = "dias"; break;
                case eTipoSelecao.Mes: descricaoDetalhamento = "dias"; break;
                case eTipoSelecao.Bimestre: descricaoDetalhamento = "meses"; break;
                case eTipoSelecao.Trimestre: descricaoDetalhamento = "meses"; break;
                case eTipoSelecao.Semestre: descricaoDetalhamento = "meses"; break;
                case eTipoSelecao.Ano: descricaoDetalhamento = "meses"; break;
                default: return null;
            }

            return $"Visualizar {descricaoDetalhamento}";
        }

        void Series_DataPointerDown(LiveChartsCore.Kernel.Sketches.IChartView chart, IEnumerable<LiveChartsCore.Kernel.ChartPoint<LiveChartsCore.Defaults.ObservablePoint, LiveChartsCore.SkiaSharpView.Drawing.Geometries.RoundedRectangleGeometry, LiveChartsCore.SkiaSharpView.Drawing.Geometries.LabelGeometry>> points)
        {
            // Any failure, including a point with no model, ends the handler without opening a tab
            // and without reporting anything.
            try
            {
                // The X value was set to the position in _aberturasPorPeriodo when the point was
                // created, so casting it back gives the index of the clicked period.
                int index = (int)(points.First().Model?.X ?? throw new Exception());
                var periodo = _aberturasPorPeriodo[index].Periodo;
                // The preference is read on every click, so a change takes effect without
                // reloading the chart.
                bool desconsiderarDevolucao = Preferencias.GetPreferencias().DesconsiderarDevolucoes;

                // The active filters are kept (IgnorarFiltros false), so the client list matches
                // what the chart counted.
                var clientes = AtividadeService.ClientesAbertos(Parametros!.VirtualDatabase, periodo,
                new AtividadeService.ClientesAbertosOptions()
                {
                    IgnorarFiltros = false,
                    IgnorarDevolucoes = desconsiderarDevolucao
                });

                // Works on a copy, so the database's own filters are left unchanged. Any existing
                // ClientePositivacao filters are replaced by one filter per opened client.
                var filtros = Parametros!.VirtualDatabase.Filtros.ToList();
                filtros.RemoveAll(x => x.Tipo == eTipo.ClientePositivacao);
                filtros.AddRange(clientes.Select(x => new Filtro(eTipo.ClientePositivacao, x.ID, x.Nome)));

                // The detail page shows only new-activity history, grouped by client.
                var configuracoes = new ConfiguracoesHistoricoAtividade
                    (
                        [eTipoAtividade.Novo],
                        eVisualizacaoHistoricoAtividade.Cliente
                    );

                var tela = new PaginaView(eModulo.RelatorioAtividadeHistorico, configuracoes, filtros, periodo);

                // If no handler is attached, the page is built and then dropped.
                AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(tela));
            }
            catch { }
        }
    }
}
