/*
 * Shows a grade as five stars. A change of the Nota dependency property runs the static callback,
 * which copies the grade's integer value into NumeroNota. The NumeroNota setter raises
 * notifications for the five EstrelaNAtiva flags, so each bound star can switch on or off.
 * TamanhoEstrela and TextoVisivel are plain notifying properties for the star size and for whether
 * the text shows.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

#pragma warning disable CA1416
namespace ValraRen.Views.Controls.Rating;

/// <summary>
/// Interaction logic for RatingControl.xaml
/// </summary>
public partial class RatingControl : UserControl, INotifyPropertyChanged
{
    public static readonly DependencyProperty NotaProperty =
        DependencyProperty.Register(nameof(Nota), 
            typeof(Model.Nota), 
            typeof(RatingControl), 
            new FrameworkPropertyMetadata(default(Model.Nota), FrameworkPropertyMetadataOptions.None, OnNotaAlterada));

    public Model.Nota Nota
    {
        get => (Model.Nota)GetValue(NotaProperty);
        set => SetValue(NotaProperty, value);
    }

    private double _tamanhoEstrela = 20;

    public double TamanhoEstrela
    {
        get => _tamanhoEstrela;
        set
        {
            if (_tamanhoEstrela == value)
                return;

            _tamanhoEstrela = value;
            this.OnPropertyChanged(nameof(TamanhoEstrela));
        }
    }

    private bool _textoVisivel;

    public bool TextoVisivel
    {
        get => _textoVisivel;
        set
        {
            if (_textoVisivel == value)
                return;

            _textoVisivel = value;
            this.OnPropertyChanged(nameof(TextoVisivel));
        }
    }

    private int _numeroNota;

    public int NumeroNota
    {
        get => _numeroNota;
        set
        {
            if (_numeroNota == value)
                return;

            // The derived star flags are announced before NumeroNota itself, since they have no
            // setters and would otherwise never notify.
            _numeroNota = value;
            this.OnPropertyChanged(nameof(Estrela1Ativa));
            this.OnPropertyChanged(nameof(Estrela2Ativa));
            this.OnPropertyChanged(nameof(Estrela3Ativa));
            this.OnPropertyChanged(nameof(Estrela4Ativa));
            this.OnPropertyChanged(nameof(Estrela5Ativa));
            this.OnPropertyChanged(nameof(NumeroNota));
        }
    }

    /// <summary>
    /// Star N is on when the grade exceeds N minus 1. For example, NumeroNota 3 turns on stars 1 to
    /// 3 and leaves 4 and 5 off, and 0 leaves all five off.
    /// </summary>
    public bool Estrela1Ativa => NumeroNota > 0;
    public bool Estrela2Ativa => NumeroNota > 1;
    public bool Estrela3Ativa => NumeroNota > 2;
    public bool Estrela4Ativa => NumeroNota > 3;
    public bool Estrela5Ativa => NumeroNota > 4;

    public event PropertyChangedEventHandler PropertyChanged;

    public RatingControl()
    {
        InitializeComponent();
    }

    public void NotaAtualizada()
    {
        NumeroNota = (int) Nota;
    }
    

    /// <summary>
    /// Runs for every Nota change, including ones made through bindings, and refreshes NumeroNota
    /// from the new grade.
    /// </summary>
    private static void OnNotaAlterada(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        if (dependencyObject is not RatingControl rating)
            return;

        rating.NotaAtualizada();
    }

    protected void OnPropertyChanged(string propertyName)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
}
