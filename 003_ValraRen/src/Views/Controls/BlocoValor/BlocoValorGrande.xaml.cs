/*
 * Defines a large value tile as a Button whose texts, brushes, image, numeric change and link flag
 * are all WPF dependency properties, so each can be set or bound from XAML and used by the
 * control's markup. Two read-only helper properties work out display state from those values each
 * time they are read: whether the tooltip has enough content, and a numeric offset driven by the
 * link flag. The constructor only loads the markup through InitializeComponent.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ValraRen.Views.Controls.BlocoValor;

public partial class BlocoValorGrande : Button, INotifyPropertyChanged
{
    /// <summary>
    /// Every registration here uses its type's default as the metadata default, so unset string,
    /// brush and image properties read as null, Evolucao as 0.0 and PossuiLink as false.
    /// </summary>
    public static readonly DependencyProperty TituloProperty =
        DependencyProperty.Register(nameof(Titulo), typeof(string), typeof(BlocoValorGrande), new FrameworkPropertyMetadata(default(string)));
    public static readonly DependencyProperty CorTituloProperty =
        DependencyProperty.Register(nameof(CorTitulo), typeof(Brush), typeof(BlocoValorGrande), new FrameworkPropertyMetadata(default(Brush)));
    public static readonly DependencyProperty ValorProperty =
        DependencyProperty.Register(nameof(Valor), typeof(string), typeof(BlocoValorGrande), new FrameworkPropertyMetadata(default(string)));
    public static readonly DependencyProperty EvolucaoProperty =
        DependencyProperty.Register(nameof(Evolucao), typeof(double), typeof(BlocoValorGrande), new FrameworkPropertyMetadata(default(double)));
    public static readonly DependencyProperty ImagemProperty =
        DependencyProperty.Register(nameof(Imagem), typeof(ImageSource), typeof(BlocoValorGrande), new FrameworkPropertyMetadata(default(ImageSource)));
    public static readonly DependencyProperty TituloLegendaProperty =
        DependencyProperty.Register(nameof(TituloLegenda), typeof(string), typeof(BlocoValorGrande), new FrameworkPropertyMetadata(default(string)));
    public static readonly DependencyProperty ValorLegendaProperty =
        DependencyProperty.Register(nameof(ValorLegenda), typeof(string), typeof(BlocoValorGrande), new FrameworkPropertyMetadata(default(string)));
    public static readonly DependencyProperty InstrucoesProperty =
        DependencyProperty.Register(nameof(Instrucoes), typeof(string), typeof(BlocoValorGrande), new FrameworkPropertyMetadata(default(string)));
    public static readonly DependencyProperty DescricaoClickProperty =
        DependencyProperty.Register(nameof(DescricaoClick), typeof(string), typeof(BlocoValorGrande), new FrameworkPropertyMetadata(default(string)));
    public static readonly DependencyProperty FundoProperty =
        DependencyProperty.Register(nameof(Fundo), typeof(Brush), typeof(BlocoValorGrande), new FrameworkPropertyMetadata(default(Brush)));
    public static readonly DependencyProperty PossuiLinkProperty =
            DependencyProperty.Register(nameof(PossuiLink), typeof(bool), typeof(BlocoValorGrande), new FrameworkPropertyMetadata(default(bool)));

    /// <summary>
    /// True only when TituloLegenda, Instrucoes and Valor all hold non-whitespace text; for
    /// example, a Valor of a single space makes it false even with the other two filled. It is
    /// computed from the current dependency values on each read and stores nothing.
    /// </summary>
    public bool TooltipVisivel => string.IsNullOrWhiteSpace(TituloLegenda) == false && string.IsNullOrWhiteSpace(Instrucoes) == false && string.IsNullOrWhiteSpace(Valor) == false;
    public string Titulo
    {
        // The cast allows null because the registered default is null, so Titulo returns null
        // until it is set, despite its non-nullable type.
        get => (string?)GetValue(TituloProperty);
        set => SetValue(TituloProperty, value);
    }
    public Brush CorTitulo
    {
        get => (Brush)GetValue(CorTituloProperty);
        set => SetValue(CorTituloProperty, value);
    }
    public string Valor
    {
        get => (string?)GetValue(ValorProperty);
        set => SetValue(ValorProperty, value);
    }
    public double Evolucao
    {
        // Unboxes straight to double; the registered default of 0.0 means this cast never meets
        // null.
        get => (double)GetValue(EvolucaoProperty);
        set => SetValue(EvolucaoProperty, value);
    }
    public ImageSource? Imagem
    {
        get => (ImageSource?)GetValue(ImagemProperty);
        set => SetValue(ImagemProperty, value);
    }
    public string? TituloLegenda
    {
        get => (string?)GetValue(TituloLegendaProperty);
        set => SetValue(TituloLegendaProperty, value);
    }
    public string? ValorLegenda
    {
        get => (string?)GetValue(ValorLegendaProperty);
        set => SetValue(ValorLegendaProperty, value);
    }
    public string Instrucoes
    {
        get => (string?)GetValue(InstrucoesProperty);
        set => SetValue(InstrucoesProperty, value);
    }
    public string? DescricaoClick
    {
        get => (string?)GetValue(DescricaoClickProperty);
        set => SetValue(DescricaoClickProperty, value);
    }
    public Brush? Fundo
    {
        get => (Brush?)GetValue(FundoProperty);
        set => SetValue(FundoProperty, value);
    }
    public bool PossuiLink
    {
        get => (bool)GetValue(PossuiLinkProperty);
        set => SetValue(PossuiLinkProperty, value);
    }
    /// <summary>
    /// PossuiLink true gives 1 and false gives 0, read fresh from the dependency property each
    /// time.
    /// </summary>
    public double DeslocamentoClick => PossuiLink ? 1 : 0;

    public BlocoValorGrande()
    {
        InitializeComponent();
    }

    public event PropertyChangedEventHandler? PropertyChanged;
}
