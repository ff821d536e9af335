/*
 * Shows a performance-comparison card whose displayed values all come from one BlocoValorParams
 * dependency property. Assigning that property runs OnParametrosAlterados, which calls
 * AtualizaParametros to copy the data into properties that only this class can set. The
 * PropertyChanged attribute raises change notification for each of them, so bindings refresh.
 * Assigning null resets every property to its initial value. A click on the main grid raises
 * BlocoClicado for the host.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using PropertyChanged;
using ValraRen.Helpers;

namespace ValraRen.Views.Modulos.Representantes.ComparativoPerformance.BlocoValores;

/// <summary>
/// Exibe um bloco com o título, subtítulo e valor de comparativo de performance.
/// </summary>
[AddINotifyPropertyChangedInterface]
public partial class BlocoValoresControl : UserControl
{
    public BlocoValoresControl()
    {
        InitializeComponent();
    }

    public BlocoValorParams? BlocoValorParams
    {
        get { return (BlocoValorParams?)GetValue(BlocoValorParamsProperty); }
        set { SetValue(BlocoValorParamsProperty, value); }
    }

    /// <summary>
    /// WPF skips the change callback when the new value equals the old one, so after editing the
    /// same object in place, call AtualizaParametros directly to refresh.
    /// </summary>
    public static readonly DependencyProperty BlocoValorParamsProperty =
        DependencyProperty.Register(nameof(BlocoValorParams), typeof(BlocoValorParams),
            typeof(BlocoValoresControl),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None,
                OnParametrosAlterados));

    public ImageSource? Imagem { get; private set; }
    public string? Titulo { get; private set; } = string.Empty;
    public string? Subtitulo { get; private set; } = string.Empty;
    public double Valor { get; private set; }
    public string? ValorFormatado { get; private set; } = string.Empty;
    public float Crescimento { get; private set; }
    public List<BlocoValorItem> Itens { get; private set; } = [];
    /// <summary>
    /// FindResource throws if the application has no Texto resource, and this initializer runs on
    /// every construction.
    /// </summary>
    public Brush CorValor { get; private set; } =
        (SolidColorBrush)Application.Current.FindResource("Texto");
    public double ValorMaximo { get; private set; }
    public Brush CorGrafico { get; private set; } = Brushes.Transparent;
    public string? NomePeriodo { get; private set; } = string.Empty;
    public string? NomePeriodoAnterior { get; private set; } = string.Empty;
    public eTipoRanking TipoRanking { get; private set; }
    public string? Observacao { get; private set; } = string.Empty;

    public event EventHandler? BlocoClicado;

    /// <summary>
    /// The cast yields null for any other owner, so the refresh is skipped instead of throwing.
    /// </summary>
    private static void OnParametrosAlterados(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        (dependencyObject as BlocoValoresControl)?.AtualizaParametros();
    }

    public void AtualizaParametros()
    {
        // Setting BlocoValorParams to null clears the displayed values.
        if (BlocoValorParams is null)
        {
            Imagem = null;
            Titulo = string.Empty;
            Subtitulo = string.Empty;
            Valor = 0;
            Crescimento = 0;
            ValorFormatado = string.Empty;
            Itens = [];
            CorValor = (SolidColorBrush)Application.Current.FindResource("Texto");
            ValorMaximo = 0;
            CorGrafico = Brushes.Transparent;
            TipoRanking = default;
            NomePeriodo = string.Empty;
            NomePeriodoAnterior = string.Empty;
            Observacao = string.Empty;
            return;
        }

        Imagem = BlocoValorParams.ValorDados.Imagem;
        Titulo = BlocoValorParams.ValorDados.Titulo;
        Subtitulo = BlocoValorParams.ValorDados.Subtitulo;
        Valor = BlocoValorParams.ValorDados.Valor;
        Crescimento = BlocoValorParams.ValorDados.Crescimento;
        ValorFormatado = FormatoValorHelpers.GetValorFormatado(Valor, BlocoValorParams.ValorDados.FormatoValor);
        // The data's list is referenced, not copied, so editing it later does not trigger a
        // refresh here.
        Itens = BlocoValorParams.ValorDados.Itens;
        // For example, -5 gives the negative brush, 0 the neutral one, 12 in money format the
        // money brush, and 12 in any other format the text brush.
        CorValor = ColorConverter.GetCorValor(BlocoValorParams.ValorDados.FormatoValor, BlocoValorParams.ValorDados.Valor);
        // Max throws on an empty sequence, so an empty list yields 0 instead; items valued 3, 8
        // and 5 give 8.
        ValorMaximo = Itens.Count == 0 ? 0 : Itens.Max(x => x.Valor);
        CorGrafico = BlocoValorParams.ValorDados.CorGrafico;
        TipoRanking = BlocoValorParams.TipoRanking;
        NomePeriodo = BlocoValorParams.NomePeriodo;
        NomePeriodoAnterior = BlocoValorParams.NomePeriodoAnterior;
        Observacao = BlocoValorParams.ValorDados.Observacao;
    }

    private void GridPrincipal_Click(object sender, RoutedEventArgs e)
    {
        // Passes this control as sender and carries no event data.
        BlocoClicado?.Invoke(this, EventArgs.Empty);
    }
}
