/*
 * WPF user control that charts three monthly averages (clients opened, recovered and lost) over a
 * selected date range as side-by-side columns. Assigning a new Parametros value triggers Atualiza,
 * which checks the inputs and computes each average. It then writes each average into the single
 * point held by one of three observable collections, and each collection feeds one column series.
 * IniciaGrafico must run before Atualiza, because it creates those points along with the axes and
 * series. The constructor calls IniciaGrafico before InitializeComponent, so the chart properties
 * already hold values when the XAML loads.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using LiveChartsCore;
using LiveChartsCore.Defaults;
using LiveChartsCore.Kernel;
using LiveChartsCore.Measure;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Painting;
using ValraRen;
using Cyreren.Helpers.Extensions;
using ValraRen.Views.Modulos.AberturasEPerdas.Dashboard;
using SkiaSharp;

namespace Views.Modulos.AberturasEPerdas.Dashboard.Visualizacoes.Cliente.MovimentacaoMediaMes;

public partial class MovimentacaoMediaMesControl : UserControl, INotifyPropertyChanged
{
    /// <summary>
    /// Set at the end of IniciaGrafico; while it is true, Atualiza does not rebuild the chart, so
    /// each collection keeps exactly one point.
    /// </summary>
    bool _graficoIniciado;
    /// <summary>
    /// True when the selected range is shorter than the minimum day count in Atualiza.
    /// </summary>
    bool _periodoInvalido;
    double _clientesAbertosPorMes;
    /// <summary>
    /// Stored as a positive number; only the plotted point is negated.
    /// </summary>
    double _clientesPerdidosPorMes;
    double _clientesRecuperadosPorMes;

    /// <summary>
    /// Backing fields for the chart bindings; they stay null until IniciaGrafico assigns them.
    /// </summary>
    List<ISeries>? _series;
    List<Axis>? _xAxes;
    List<Axis>? _yAxes;
    Margin? _drawMargin;

    public event PropertyChangedEventHandler? PropertyChanged;

    public MovimentacaoMediaMesParams? Parametros
    {
        get => (MovimentacaoMediaMesParams)GetValue(ParametrosProperty);
        set => SetValue(ParametrosProperty, value);
    }

    /// <summary>
    /// The null default and the change callback mean that only assigning a different Parametros
    /// value causes a recompute; changing fields inside the same instance does not.
    /// </summary>
    public static readonly DependencyProperty ParametrosProperty =
        DependencyProperty.Register(
            nameof(Parametros),
            typeof(MovimentacaoMediaMesParams),
            typeof(MovimentacaoMediaMesControl),
            new FrameworkPropertyMetadata(null, OnParametrosChanged));


    public bool GraficoIniciado
    {
        get => _graficoIniciado;
        private set
        {
            // Raises PropertyChanged only on an actual change; the other setters follow the same
            // pattern.
            if (_graficoIniciado == value)
                return;
            _graficoIniciado = value;
            OnPropertyChanged(new(nameof(GraficoIniciado)));
        }
    }

    public bool PeriodoInvalido
    {
        get => _periodoInvalido;
        private set
        {
            if (_periodoInvalido == value) return;
            _periodoInvalido = value;
            OnPropertyChanged(new(nameof(PeriodoInvalido)));
        }
    }

    public double ClientesAbertosPorMes
    {
        get => _clientesAbertosPorMes;
        private set
        {
            if (_clientesAbertosPorMes == value) return;
            _clientesAbertosPorMes = value;
            OnPropertyChanged(new(nameof(ClientesAbertosPorMes)));
        }
    }

    public double ClientesPerdidosPorMes
    {
        get => _clientesPerdidosPorMes;
        private set
        {
            if (_clientesPerdidosPorMes == value)
                return;
            _clientesPerdidosPorMes = value;
            OnPropertyChanged(new(nameof(ClientesPerdidosPorMes)));
        }
    }

    public double ClientesRecuperadosPorMes
    {
        get => _clientesRecuperadosPorMes;
        private set
        {
            if (_clientesRecuperadosPorMes == value)
                return;
            _clientesRecuperadosPorMes = value;
            OnPropertyChanged(new(nameof(ClientesRecuperadosPorMes)));
        }
    }

    public List<ISeries>? Series
    {
        get => _series;
        private set
        {
            // List does not override Equals, so this is a reference check: assigning a new list
            // always notifies, even when its contents are identical.
            if (Equals(_series, value))
                return;
            _series = value;
            OnPropertyChanged(new(nameof(Series)));
        }
    }

    public List<Axis>? XAxes
    {
        get => _xAxes;
        private set
        {
            if (Equals(_xAxes, value))
                return;
            _xAxes = value;
            OnPropertyChanged(new(nameof(XAxes)));
        }
    }

    public List<Axis>? YAxes
    {
        get => _yAxes;
        private set
        {
            if (Equals(_yAxes, value))
                return;
            _yAxes = value;
            OnPropertyChanged(new(nameof(YAxes)));
        }
    }

    public Margin? DrawMargin
    {
        get => _drawMargin;
        private set
        {
            if (Equals(_drawMargin, value))
                return;
            _drawMargin = value;
            OnPropertyChanged(new(nameof(DrawMargin)));
        }
    }

    public MovimentacaoMediaMesControl()
    {
        // Runs before InitializeComponent so that Series, XAxes, YAxes and DrawMargin are set
        // before the XAML loads.
        IniciaGrafico();
        InitializeComponent();
    }

    protected void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
    {
        PropertyChanged?.Invoke(this, eventArgs);
    }

    /// <summary>
    /// Static callback required by the DependencyProperty; it forwards to the instance when the
    /// sender is this control type.
    /// </summary>
    private static void OnParametrosChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        (dependencyObject as MovimentacaoMediaMesControl)?.Atualiza();
    }

    private void Atualiza()
    {
        // Divides the total over the range by its day count and scales the result by 30.42.
        // Example: a sum of 90 over 60 days gives 90 / 60 * 30.42 = 45.63.
        double GetMediaPorMes(IEnumerable<GraficoItem> series, int quantidadeDiasSelecionados)
        {
            // The conversion to double comes first, so the division is not integer division. A day
            // count of zero cannot reach this point, because ranges under 40 days return earlier.
            return Convert.ToDouble(series.Sum(x => x.Quantidade)) / quantidadeDiasSelecionados * 30.42;
        }
        
        // Any missing input returns early and leaves the previous averages and bars unchanged.
        // DateOnly.MinValue counts as unset.
        if (Parametros == null) return;
        if (Parametros.DataInicialSelecionada == null || Parametros.DataInicialSelecionada == DateOnly.MinValue) return;
        if (Parametros.DataFinalSelecionada == null || Parametros.DataFinalSelecionada == DateOnly.MinValue) return;
        if (Parametros.SeriesClientesNovos == null) return;
        if (Parametros.SeriesClientesPerdidos == null) return;
        if (Parametros.SeriesClientesRecuperados == null) return;

        if (!GraficoIniciado) IniciaGrafico();
        // Cleared before the length check, so a valid range removes a warning left by an earlier
        // short range.
        PeriodoInvalido = false;

        var quantidadeDiasSelecionados = Parametros.DataInicialSelecionada.Value.DiasAte(Parametros.DataFinalSelecionada.Value);
        const int minimoDeDiasNoPeriodo = 40;
        // Example: a 30-day range sets PeriodoInvalido and returns, so the averages and bars still
        // show the values from the last valid range.
        if (quantidadeDiasSelecionados < minimoDeDiasNoPeriodo)
        {
            PeriodoInvalido = true;
            return;
        }

        ClientesAbertosPorMes = GetMediaPorMes(Parametros.SeriesClientesNovos, quantidadeDiasSelecionados);
        ClientesPerdidosPorMes = GetMediaPorMes(Parametros.SeriesClientesPerdidos, quantidadeDiasSelecionados);
        ClientesRecuperadosPorMes = GetMediaPorMes(Parametros.SeriesClientesRecuperados, quantidadeDiasSelecionados);
        // Updates the existing points instead of replacing the collections; the series keep their
        // Values reference and redraw from the changed Y. Index 0 exists only because
        // IniciaGrafico added one point to each collection.
        _abertos[0].Y = ClientesAbertosPorMes;
        // Negated so that the lost-clients bar extends below zero.
        _perdidos[0].Y = -ClientesPerdidosPorMes;
        _recuperados[0].Y = ClientesRecuperadosPorMes;
    }

    /// <summary>
    /// Each collection holds a single point at X = 0 after IniciaGrafico; Atualiza changes only its
    /// Y.
    /// </summary>
    ObservableCollection<ObservablePoint> _abertos = [];
    ObservableCollection<ObservablePoint> _perdidos = [];
    ObservableCollection<ObservablePoint> _recuperados = [];

    private void IniciaGrafico()
    {
        DrawMargin = new Margin(0, 20);

        IniciaEixos();
        IniciaSeries();

        GraficoIniciado = true;

        return;

        void IniciaEixos()
        {
            // The X axis is hidden because every series plots a single point at X = 0, so the axis
            // would carry no information.
            XAxes =
            [
                new Axis
                {
                    IsVisible = false,
                }
            ];

            YAxes =
            [
                new Axis
                {
                    // A null LabelsPaint hides the Y labels and keeps the gridlines. The gridline
                    // color comes from the application resource "Borda", parsed by SKColor.Parse;
                    // FindResource throws if that key is missing.
                    LabelsPaint = null,
                    SeparatorsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda"))))
                }
            ];
        }

        void IniciaSeries()
        {
            // One point per series; each call appends another point, which is why the chart is
            // built only once.
            _abertos.Add(new ObservablePoint(0, 0));
            _perdidos.Add(new ObservablePoint(0, 0));
            _recuperados.Add(new ObservablePoint(0, 0));

            // The order in this list sets the column order: Abertos, Recuperados, Perdidos. Each
            // color comes from a resource key, so a missing key throws while the chart is being
            // built.
            Series =
            [
                new ColumnSeries<ObservablePoint>
                {
                    // The two positive series add "+" to nonzero labels, so 12.345 shows as
                    // "+12.3" and zero shows as "0.0". The Perdidos label has no prefix because
                    // its negative value already shows a minus sign. The N1 format follows the
                    // current culture.
                    Name = "Abertos",
                    Values = _abertos,
                    Padding = 5,
                    MaxBarWidth = 50,
                    DataLabelsPosition = DataLabelsPosition.Top,
                    DataLabelsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(FindResource("AtividadeNovo")))),
                    DataLabelsSize = 13,
                    DataLabelsFormatter = datalabel => $"{(datalabel.Coordinate.PrimaryValue != 0 ? "+" : "")}{datalabel.Coordinate.PrimaryValue:N1}",
                    Fill = new SolidColorPaint(SKColor.Parse(Convert.ToString(FindResource("AtividadeNovo")))),
                },

                new ColumnSeries<ObservablePoint>
                {
                    Name = "Recuperados",
                    Values = _recuperados,
                    Padding = 5,
                    MaxBarWidth = 50,
                    DataLabelsPosition = DataLabelsPosition.Top,
                    DataLabelsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(FindResource("AtividadeRecuperado")))),
                    DataLabelsSize = 13,
                    DataLabelsFormatter = datalabel => (datalabel.Coordinate.PrimaryValue != 0 ? "+" : "") + datalabel.Coordinate.PrimaryValue.ToString("N1"),
                    Fill = new SolidColorPaint(SKColor.Parse(Convert.ToString(FindResource("AtividadeRecuperado")))),
                },

                new ColumnSeries<ObservablePoint>
                {
                    Name = "Perdidos",
                    Values = _perdidos,
                    Padding = 5,
                    MaxBarWidth = 50,
                    DataLabelsPosition = DataLabelsPosition.Top,
                    DataLabelsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(FindResource("AtividadeInativo")))),
                    DataLabelsSize = 13,
                    DataLabelsFormatter = datalabel => datalabel.Coordinate.PrimaryValue.ToString("N1"),
                    Fill = new SolidColorPaint(SKColor.Parse(Convert.ToString(FindResource("AtividadeInativo")))),
                }
            ];
        }
    }
}
