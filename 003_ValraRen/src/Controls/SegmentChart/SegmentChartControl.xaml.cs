/*
 * Draws a proportional bar from the segments in Segmentos, which is redrawn each time that
 * property gets a new value. The change callback computes each segment's share of the total into
 * BlocosGrafico. It then rebuilds the ControleGrid columns as star widths, with one Rectangle per
 * segment carrying a tooltip. Changes to BlocosGrafico are raised through PropertyChanged.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Shapes;

namespace ValraRen.Controls.SegmentChart;

public partial class SegmentChartControl : UserControl, INotifyPropertyChanged
{
    /// <summary>
    /// The callback runs only when the property value itself is replaced, so adding to or removing
    /// from the same collection does not redraw the chart.
    /// </summary>
    public static readonly DependencyProperty SegmentosProperty = DependencyProperty.Register(nameof(Segmentos), typeof(IEnumerable<Segment>), typeof(SegmentChartControl), new FrameworkPropertyMetadata(Enumerable.Empty<Segment>(), FrameworkPropertyMetadataOptions.None, OnSegmentosChanged));

    private IEnumerable<BlocoGrafico> _blocosGrafico = Enumerable.Empty<BlocoGrafico>();

    public event PropertyChangedEventHandler? PropertyChanged;

    public IEnumerable<Segment> Segmentos
    {
        get
        {
            return (IEnumerable<Segment>)GetValue(SegmentosProperty);
        }
        set
        {
            SetValue(SegmentosProperty, value);
        }
    }

    public IEnumerable<BlocoGrafico> BlocosGrafico
    {
        get
        {
            return _blocosGrafico;
        }
        private set
        {
            // This compares by reference, so each new query assigned by
            // AtualizaSegmentosPercentual counts as a change and raises PropertyChanged.
            if (object.Equals(_blocosGrafico, value))
            {
                return;
            }
            _blocosGrafico = value;
            OnPropertyChanged(nameof(BlocosGrafico));
        }
    }

    private static void OnSegmentosChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        (dependencyObject as SegmentChartControl)?.AtualizaSegmentosPercentual();
    }

    private void AtualizaSegmentosPercentual()
    {
        if (Segmentos == null || !Segmentos.Any())
        {
            BlocosGrafico = Enumerable.Empty<BlocoGrafico>();
            return;
        }
        // For example, values 30 and 10 give a total of 40 and shares of 0.75 and 0.25; a total of
        // 0 gives every block a width of 0 instead of dividing by zero.
        int valorTotal = Segmentos.Sum((Segment x) => x.Valor);
        // The Select is deferred, so each loop below re-runs it against Segmentos and builds new
        // BlocoGrafico objects; Ordem is the segment's position and later serves as its column
        // index.
        BlocosGrafico = Segmentos.Select(delegate(Segment s, int i)
        {
            BlocoGrafico blocoGrafico = new BlocoGrafico
            {
                Nome = s.Nome,
                Valor = s.Valor,
                Cor = s.Cor,
                LarguraPercentual = valorTotal == 0 ? 0f : (float)s.Valor / (float)valorTotal,
                Ordem = i
            };
            return blocoGrafico;
        });
        // Shares become star widths, so 0.75 and 0.25 split the grid 3 to 1 at any pixel width.
        ControleGrid.ColumnDefinitions.Clear();
        foreach (BlocoGrafico blocosGrafico in BlocosGrafico)
        {
            ControleGrid.ColumnDefinitions.Add(new ColumnDefinition
            {
                Width = new GridLength(blocosGrafico.LarguraPercentual, GridUnitType.Star)
            });
        }
        // Old rectangles are cleared first so that a shorter segment list leaves no stale blocks
        // behind.
        ControleGrid.Children.Clear();
        foreach (BlocoGrafico blocosGrafico2 in BlocosGrafico)
        {
            Rectangle rectangle = new Rectangle();
            rectangle.Fill = blocosGrafico2.Cor;
            // N0 shows the value with group separators and no decimals, in the current culture.
            rectangle.ToolTip = $"{blocosGrafico2.Nome}: {blocosGrafico2.Valor:N0}";
            Rectangle element = rectangle;
            ControleGrid.Children.Add(element);
            Grid.SetColumn(element, blocosGrafico2.Ordem);
        }
    }

    public SegmentChartControl()
    {
        InitializeComponent();
    }

    protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
    {
        OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
    }

    protected virtual void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
    {
        PropertyChanged?.Invoke(this, eventArgs);
    }
}
