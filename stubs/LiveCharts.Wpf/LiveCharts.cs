// Stand-in for LiveCharts.Wpf 0.9 and its core assembly LiveCharts (not served by any registry here).
// Only the members 003_ValraRen's modules call: value collections, chart points, the XY mapper and the
// custom-tooltip contract. It draws nothing; the values and mappers hold what the code puts in them.
using System.Collections.ObjectModel;
using System.Windows.Media;

namespace LiveCharts
{
    /// <summary>Values of one series; an observable list, as the chart watches it.</summary>
    public class ChartValues<T> : ObservableCollection<T>
    {
        public ChartValues() { }
        public ChartValues(IEnumerable<T> valores) : base(valores) { }

        public void AddRange(IEnumerable<T> valores)
        {
            foreach (var valor in valores) Add(valor);
        }
    }

    /// <summary>One point of a series: its coordinates and the value it was made from.</summary>
    public class ChartPoint
    {
        public double X { get; set; }
        public double Y { get; set; }
        public int Key { get; set; }
        public object? Instance { get; set; }
    }

    public enum TooltipSelectionMode { Auto, OnlySender, SharedXValues, SharedYValues, SharedXInSeries, SharedYInSeries }

    public enum SeriesOrientation { All, Horizontal, Vertical }

    /// <summary>Global mappers: which X/Y a value of a given type is drawn at.</summary>
    public static class Charting
    {
        private static readonly Dictionary<Type, (object Mapper, SeriesOrientation Orientacao)> _mappers = [];

        public static void For<T>(object mapper, SeriesOrientation orientation = SeriesOrientation.All) =>
            _mappers[typeof(T)] = (mapper, orientation);
    }
}

namespace LiveCharts.Configurations
{
    public static class Mappers
    {
        public static CartesianMapper<T> Xy<T>() => new();
    }

    /// <summary>Maps a value (and its index) to X, Y and an optional fill.</summary>
    public class CartesianMapper<T>
    {
        public Func<T, int, double>? XFn { get; private set; }
        public Func<T, int, double>? YFn { get; private set; }
        public Func<T, int, object>? FillFn { get; private set; }

        public CartesianMapper<T> X(Func<T, double> fn) { XFn = (v, _) => fn(v); return this; }
        public CartesianMapper<T> X(Func<T, int, double> fn) { XFn = fn; return this; }
        public CartesianMapper<T> Y(Func<T, double> fn) { YFn = (v, _) => fn(v); return this; }
        public CartesianMapper<T> Y(Func<T, int, double> fn) { YFn = fn; return this; }
        public CartesianMapper<T> Fill(Func<T, int, object> fn) { FillFn = fn; return this; }
        public CartesianMapper<T> Fill(Func<T, object> fn) { FillFn = (v, _) => fn(v); return this; }
    }
}

namespace LiveCharts.Wpf
{
    /// <summary>The points under the pointer, handed to a custom tooltip.</summary>
    public class TooltipData
    {
        public List<DataPointViewModel> Points { get; set; } = [];
    }

    public class DataPointViewModel
    {
        public ChartPoint ChartPoint { get; set; } = new();
        public SeriesViewModel Series { get; set; } = new();
    }

    public class SeriesViewModel
    {
        public string? Title { get; set; }
        public Brush? Fill { get; set; }
        public Brush? Stroke { get; set; }
    }

    /// <summary>Contract of a custom tooltip control.</summary>
    public interface IChartTooltip : System.ComponentModel.INotifyPropertyChanged
    {
        TooltipData? Data { get; set; }
        TooltipSelectionMode? SelectionMode { get; set; }
    }
}
