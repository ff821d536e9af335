/*
 * A column chart comparing client counts across five activity types, driven by the Valores
 * dependency property. The first change of Valores builds the chart once: margin, a hidden X axis,
 * a Y axis styled from application resources, and one column series per activity. Each series is
 * backed by a collection that holds a single point at X = 0. Later changes only overwrite the Y of
 * those points, which redraws the columns without replacing Series or the axes.
 */
using LiveChartsCore;
using LiveChartsCore.Defaults;
using LiveChartsCore.Drawing;
using LiveChartsCore.Kernel;
using LiveChartsCore.Measure;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Drawing.Geometries;
using LiveChartsCore.SkiaSharpView.Painting;
using PropertyChanged;
using ValraRen.Model;
using ValraRen.Model.Atividade;
using SkiaSharp;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Views.Modulos.AberturasEPerdas.Dashboard.Visualizacoes.Cliente.GraficoComposicao
{
    /// <summary>
    /// Interaction logic for GraficoComposicaoControl.xaml
    /// </summary>
    public partial class GraficoComposicaoControl : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Keeps IniciaGrafico to a single run, so each point collection keeps exactly one point.
        /// </summary>
        private bool _iniciado = false;
        private ObservableCollection<ObservablePoint> _quantidadeAtivos = new();
        private ObservableCollection<ObservablePoint> _quantidadeNovos = new();
        private ObservableCollection<ObservablePoint> _quantidadeRecuperados = new();
        private ObservableCollection<ObservablePoint> _quantidadeQuaseInativos = new();
        private ObservableCollection<ObservablePoint> _quantidadeInativos = new();

        public event PropertyChangedEventHandler? PropertyChanged;

        [AlsoNotifyFor(nameof(Series))]
        public List<ISeries> Series { get; private set; }

        [AlsoNotifyFor(nameof(XAxes))]
        public List<Axis> XAxes { get; private set; }

        [AlsoNotifyFor(nameof(YAxes))]
        public List<Axis> YAxes { get; private set; }

        [AlsoNotifyFor(nameof(DrawMargin))]
        public Margin DrawMargin { get; private set; }

        /// <summary>
        /// Each of the five activity keys read in ValoresAtualizados must be present, because that
        /// method uses the dictionary indexer.
        /// </summary>
        public Dictionary<eTipoAtividade, int>? Valores
        {
            get => (Dictionary<eTipoAtividade, int>?)GetValue(ValoresProperty);
            set => SetValue(ValoresProperty, value);
        }

        public static readonly DependencyProperty ValoresProperty = DependencyProperty.Register(
            "Valores",
            typeof(Dictionary<eTipoAtividade, int>),
            typeof(GraficoComposicaoControl),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None,
                OnValoresChanged));

        public GraficoComposicaoControl()
        {
            InitializeComponent();
        }//GraficoComposicaoControl

        private static void OnValoresChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e) => (dependencyObject as GraficoComposicaoControl)?.ValoresAtualizados();

        private void IniciaGrafico()
        {
            // The top margin of 20 leaves room above the tallest column for its data label.
            DrawMargin = new Margin(0, 20, 0, 0);
            IniciaEixos();
            IniciaSeries();

            _iniciado = true;
        }//IniciaGrafico

        private void IniciaEixos()
        {
            XAxes = new List<Axis>
            {
                new Axis
                {
                    IsVisible = false,
                }
            };//XAxes

            YAxes = new List<Axis>
            {
                new Axis
                {
                    // Tick labels are formatted as whole numbers with group separators, and
                    // MinLimit 0 keeps the axis starting at zero.
                    Labeler = (valor) => valor.ToString("N0"),
                    LabelsPaint = new SolidColorPaint
                    {
                        Color = SKColor.Parse(Convert.ToString(Application.Current.FindResource("TextoSecundario"))),
                        FontFamily = (Application.Current.FindResource("DemiBold")).ToString(),
                        IsAntialias = true
                    },
                    SeparatorsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda")))),
                    TextSize = 11,
                    MinLimit = 0,
                },
            };//YAxes
        }//IniciaEixos

        private void IniciaSeries()
        {
            // Each series starts with one point at zero, so ValoresAtualizados can write to index
            // 0 of every collection.
            _quantidadeAtivos.Add(new ObservablePoint(0,0));
            _quantidadeNovos.Add(new ObservablePoint(0, 0));
            _quantidadeRecuperados.Add(new ObservablePoint(0, 0));
            _quantidadeQuaseInativos.Add(new ObservablePoint(0, 0));
            _quantidadeInativos.Add(new ObservablePoint(0, 0));

            // The array order sets the series order, and therefore the column order: Ativo, Novo,
            // Recuperado, QuaseInativo, Inativo.
            var graficos = new[]
            {
                (eTipoAtividade.Ativo, _quantidadeAtivos),
                (eTipoAtividade.Novo, _quantidadeNovos),
                (eTipoAtividade.Recuperado, _quantidadeRecuperados),
                (eTipoAtividade.QuaseInativo, _quantidadeQuaseInativos),
                (eTipoAtividade.Inativo, _quantidadeInativos),
            }.Select(serie =>
            {
                var atividade = AtividadeFactory.GetAtividade(serie.Item1);

                return new ColumnSeries<ObservablePoint>
                {
                    Name = atividade.DescricaoPlural,
                    Fill = new SolidColorPaint(new SKColor(atividade.ForegroundColor.Color.R, atividade.ForegroundColor.Color.G, atividade.ForegroundColor.Color.B)),
                    DataLabelsPosition = DataLabelsPosition.Left,
                    DataPadding = new LvcPoint(0, 20),
                    Padding = 5,
                    MaxBarWidth = 100,
                    DataLabelsPaint = new SolidColorPaint(new SKColor(25, 25, 25)),
                    DataLabelsSize = 13,
                    DataLabelsFormatter = (datalabel) => datalabel.Coordinate.PrimaryValue.ToString("N0"),
                    Values = serie.Item2
                };
            });//graficos

            // ToList runs the deferred Select once, so the series hold the same point collections
            // that ValoresAtualizados writes to.
            Series = graficos.ToList<ISeries>();
        }//IniciaSeries

        private void ValoresAtualizados()
        {
            // The chart is built lazily on the first value change, and always before the points
            // below are written.
            if (!_iniciado)
                IniciaGrafico();

            // The observable points notify the chart when Y changes, so assigning the count is
            // enough to redraw its column.
            _quantidadeAtivos[0].Y = (double)Valores[eTipoAtividade.Ativo];
            _quantidadeNovos[0].Y = (double)Valores[eTipoAtividade.Novo];
            _quantidadeRecuperados[0].Y = (double)Valores[eTipoAtividade.Recuperado];
            _quantidadeQuaseInativos[0].Y = (double)Valores[eTipoAtividade.QuaseInativo];
            _quantidadeInativos[0].Y = (double)Valores[eTipoAtividade.Inativo];
        }//ValoresAtualizados
    }
}
