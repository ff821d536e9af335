/*
 * RankingChartControl holds a list of RankingChartItem values and the brushes for a chart drawn by
 * its XAML, and derives the state that XAML binds to. Itens, CorValor and CorBarra are dependency
 * properties. VisualizacaoVertical, ValorMaximo and TelaPequena raise PropertyChanged themselves.
 * Replacing Itens goes through the static OnItensChanged callback to the instance method, which
 * recomputes ValorMaximo. Each resize recomputes TelaPequena from the new width and the current
 * VisualizacaoVertical.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ValraRen.Controls.Charts.RankingChart
{
    /// <summary>
    /// Interação lógica para RankingChartControl.xam
    /// </summary>
    public partial class RankingChartControl : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// The change callback fires only when a new list is assigned. Adding to or removing from
        /// the current list leaves ValorMaximo as it was.
        /// </summary>
        public static readonly DependencyProperty ItensProperty = DependencyProperty.Register(nameof(Itens), typeof(List<RankingChartItem>), typeof(RankingChartControl), new FrameworkPropertyMetadata(new List<RankingChartItem>(), FrameworkPropertyMetadataOptions.None, OnItensChanged));
        public List<RankingChartItem> Itens { get => (List<RankingChartItem>)GetValue(ItensProperty); set => SetValue(ItensProperty, value); }

        public static readonly DependencyProperty CorValorProperty = DependencyProperty.Register(nameof(CorValor), typeof(Brush), typeof(RankingChartControl), new FrameworkPropertyMetadata(Brushes.Gray));
        public Brush CorValor { get => (Brush)GetValue(CorValorProperty); set => SetValue(CorValorProperty, value); }

        /// <summary>
        /// The default brush is looked up once, when the property is registered.
        /// Application.Current must therefore exist and hold a CorPadrao resource, or FindResource
        /// throws.
        /// </summary>
        public static readonly DependencyProperty CorBarraProperty = DependencyProperty.Register(nameof(CorBarra), typeof(Brush), typeof(RankingChartControl), new FrameworkPropertyMetadata((SolidColorBrush)Application.Current.FindResource("CorPadrao")));
        public Brush CorBarra { get => (Brush)GetValue(CorBarraProperty); set => SetValue(CorBarraProperty, value); }

        public event PropertyChangedEventHandler? PropertyChanged;

        private static void OnItensChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            // Filters out any non-RankingChartControl target before forwarding to the instance
            // method.
            if(dependencyObject is not RankingChartControl _instance)
                return;

            _instance.OnItensChanged();
        }

        private bool _visualizacaoVertical;
        public bool VisualizacaoVertical
        {
            get => _visualizacaoVertical;
            set
            {
                if(_visualizacaoVertical == value)
                    return;

                _visualizacaoVertical = value;
                OnPropertyChanged(nameof(VisualizacaoVertical));
            }
        }

        private double _valorMaximo;
        public double ValorMaximo
        {
            get => _valorMaximo;
            private set
            {
                if(_valorMaximo == value)
                    return;

                _valorMaximo = value;
                OnPropertyChanged(nameof(ValorMaximo));
            }
        }

        private bool _telaPequena;
        public bool TelaPequena
        {
            get => _telaPequena;
            private set
            {
                if(_telaPequena == value)
                    return;

                _telaPequena = value;
                OnPropertyChanged(nameof(TelaPequena));
            }
        }

        public RankingChartControl()
        {
            InitializeComponent();
        }

        private void OnItensChanged()
        {
            // A null or empty list gives 0. Otherwise the result is the largest Valor: items
            // valued 3, 8 and 5 give 8, and all-negative values give a negative maximum.
            ValorMaximo = Itens == null ? 0 : Itens.Count == 0 ? 0 : Itens.Max(x => x.Valor);
        }

        private void Controle_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // The threshold depends on orientation. A width of 280 counts as small when horizontal
            // (below 300) but not when vertical (not below 250). Toggling VisualizacaoVertical
            // alone does not refresh TelaPequena until the next size change.
            double _tamanhoMinimo = VisualizacaoVertical ? 250 : 300;
            TelaPequena = e.NewSize.Width < _tamanhoMinimo;
        }

        protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }

    /// <summary>
    /// Only Valor is read in code, to compute ValorMaximo. All three members must be supplied at
    /// creation.
    /// </summary>
    public struct RankingChartItem
    {
        public required string Texto { get; init; }
        public required double Valor { get; init; }
        public required string ValorFormatado { get; init; }
    }
}
