/*
 * Draws a grade as five circles. When the Nota dependency property changes, the static callback
 * rebuilds the Circulos array: the first N circles get the color for grade N and the rest are
 * transparent. Assigning the new array raises PropertyChanged, so anything bound to Circulos
 * redraws. TamanhoCirculo is a plain notifying property for the circle size, and CorCirculo gives
 * the single color for the current grade.
 */
using ValraRen.Model;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using SolidColorBrush = System.Windows.Media.SolidColorBrush;

namespace ValraRen.Views.Controls.Rating;

/// <summary>
/// Interaction logic for CircleRatingControl.xaml
/// </summary>
public partial class CircleRatingControl : UserControl, INotifyPropertyChanged
{
    /// <summary>
    /// Maps the integer value of a Nota to a circle color. Only keys 0 through 5 exist, so a grade
    /// whose integer value falls outside that range makes the lookup throw.
    /// </summary>
    private static Dictionary<int, SolidColorBrush> Cores => new()
    {
        { 0, new SolidColorBrush(Color.FromRgb(235, 235, 235)) },
        { 1, new SolidColorBrush(Color.FromRgb(255, 0, 0)) },
        { 2, new SolidColorBrush(Color.FromRgb(255, 122, 0)) },
        { 3, new SolidColorBrush(Color.FromRgb(255, 168, 0)) },
        { 4, new SolidColorBrush(Color.FromRgb(51, 196, 181)) },
        { 5, new SolidColorBrush(Color.FromRgb(3, 168, 0)) },
    };

    public static readonly DependencyProperty NotaProperty =
        DependencyProperty.Register(nameof(Nota), 
            typeof(Nota), 
            typeof(CircleRatingControl), 
            new FrameworkPropertyMetadata(default(Nota), FrameworkPropertyMetadataOptions.None, OnNotaAlterada));

    public Nota Nota
    {
        get => (Nota)GetValue(NotaProperty);
        set => SetValue(NotaProperty, value);
    }
        

    
    private double _tamanhoCirculo = 15;

    public double TamanhoCirculo
    {
        get => _tamanhoCirculo;
        set
        {
            if (_tamanhoCirculo == value)
                return;

            _tamanhoCirculo = value;
            this.OnPropertyChanged(nameof(TamanhoCirculo));
        }
    }

    private Circulo[] _circulos;

    public Circulo[] Circulos
    {
        get => _circulos;
        private  set
        {
            // Arrays compare by reference here, so each freshly built array from NotaAtualizada
            // counts as a change and notifies.
            if (Equals(_circulos, value))
                return;

            _circulos = value;
            this.OnPropertyChanged(nameof(Circulos));
        }
    }

    public SolidColorBrush CorCirculo => GetCor(Nota);

    public event PropertyChangedEventHandler? PropertyChanged;

    public CircleRatingControl()
    {
        InitializeComponent();
    }

    public void NotaAtualizada()
    {
        var numeroNota = (int) Nota; 
        // Example: a grade of 3 gives circles 0 to 2 the brush Cores[3] and circles 3 and 4
        // Transparent. A grade of 0 leaves all five transparent, so the grey entry for 0 never
        // appears in the circles.
        Circulos = Enumerable.Range(0, 5).Select(i => new Circulo()
        {
            Fundo = numeroNota > i ? Cores[numeroNota] : Brushes.Transparent
        }).ToArray();
    }

    private static SolidColorBrush GetCor(Nota nota)
    {
        return Cores[(int) nota];
    }

    private static void OnNotaAlterada(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        if (dependencyObject is not CircleRatingControl rating)
            return;

        rating.NotaAtualizada();
    }

    protected void OnPropertyChanged(string propertyName)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
}

public struct Circulo
{
    public SolidColorBrush Fundo { get; init; }
}
