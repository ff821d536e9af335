/*
 * Displays one value cell whose text colour and shown text depend on the sign of Valor and on the
 * Estilo column style. A change to either dependency property runs the same recompute of Cor and
 * ValorAExibir. It then raises PropertyChanged for both so bindings refresh, and Loaded repeats
 * the recompute. The text itself comes from ValorFormatado, which the caller supplies already
 * formatted.
 */
using ValraRen.Model;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ValraRen.Views.Controls.CelulaValor;

/// <summary>
/// Interaction logic for CelulaValor.xaml
/// </summary>
public partial class CelulaValor : UserControl, INotifyPropertyChanged
{
    /// <summary>
    /// Both Estilo and Valor route their changes to handlers that recompute colour and text
    /// together, because the colour choice reads both properties.
    /// </summary>
    public static readonly DependencyProperty EstiloProperty = DependencyProperty.Register(nameof(Estilo), typeof(eEstiloTotalColuna), typeof(CelulaValor), new FrameworkPropertyMetadata(default(eEstiloTotalColuna), (d, e) => ((CelulaValor)d).OnEstiloChanged()));

    public static readonly DependencyProperty ValorProperty = DependencyProperty.Register(nameof(Valor), typeof(object), typeof(CelulaValor), new FrameworkPropertyMetadata(null, (d, e) => ((CelulaValor)d).OnValorChanged()));

    /// <summary>
    /// Starts as the "Texto" brush from application resources, so that resource must exist when the
    /// control is constructed; FindResource throws if it is missing.
    /// </summary>
    public Brush Cor { get; private set; } = (SolidColorBrush)Application.Current.FindResource("Texto");

    public object Valor { get => GetValue(ValorProperty); set => SetValue(ValorProperty, value); }

    /// <summary>
    /// Has no change callback, so a new ValorFormatado reaches ValorAExibir only on the next Valor
    /// or Estilo change or on Loaded.
    /// </summary>
    public static readonly DependencyProperty ValorFormatadoProperty = DependencyProperty.Register(nameof(ValorFormatado), typeof(string), typeof(CelulaValor), new FrameworkPropertyMetadata(default(string)));

    public string ValorFormatado
    {
        get => (string)GetValue(ValorFormatadoProperty);
        set => SetValue(ValorFormatadoProperty, value);
    }

    public string ValorAExibir { get; private set; } = string.Empty;

    public eEstiloTotalColuna Estilo
    {
        get => (eEstiloTotalColuna)GetValue(EstiloProperty);
        set => SetValue(EstiloProperty, value);
    }

    public void OnValorChanged()
    {
        AtualizaCor();
        AtualizaValorAExibir();
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Cor)));
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(ValorAExibir)));
    }

    public void OnEstiloChanged()
    {
        AtualizaCor();
        AtualizaValorAExibir();
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Cor)));
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(ValorAExibir)));
    }

    private void AtualizaCor()
    {
        string GetNomeResourceCor()
        {
            // Convert.ToDecimal turns a null Valor into 0, so an unset value takes the zero
            // branch; a value that cannot be converted throws.
            var valor = Convert.ToDecimal(Valor);

            // Zero gets the secondary text colour whatever the style, before the sign is looked
            // at.
            if (valor == 0)
            {
                return "TextoSecundario";
            }

            var valorPositivo = valor > 0;

            // Example: Estilo Dinheiro with Valor -3 picks "DinheiroNegativo"; a style not listed
            // falls back to "Texto".
            return Estilo switch
            {
                eEstiloTotalColuna.Texto => "TextoSecundario",
                eEstiloTotalColuna.Dinheiro => valorPositivo ? "DinheiroPositivo" : "DinheiroNegativo",
                eEstiloTotalColuna.Numerico => valorPositivo ? "CorNumeroPositivoSolid" : "CorNumeroNegativoSolid",
                eEstiloTotalColuna.Percentual => valorPositivo ? "CorNumeroPositivoSolid" : "CorNumeroNegativoSolid",
                eEstiloTotalColuna.Evolucao => valorPositivo ? "CorEvolucaoPositivaSolid" : "CorEvolucaoNegativaSolid",
                _ => "Texto",
            };
        }

        Cor = (SolidColorBrush)Application.Current.FindResource(GetNomeResourceCor());
    }

    private void AtualizaValorAExibir()
    {
        // Only Evolucao alters the text; the other styles show ValorFormatado as given.
        if (Estilo != eEstiloTotalColuna.Evolucao)
        {
            ValorAExibir = ValorFormatado;
            return;
        }

        var valor = Convert.ToDecimal(Valor);
        // Example: 1.5 with ValorFormatado "1,5" shows "+1,5", 0 shows an empty string, and a
        // negative value shows ValorFormatado unchanged.
        ValorAExibir = valor == 0 ? "" : valor > 0 ? "+" + ValorFormatado : ValorFormatado;
    }

    public event PropertyChangedEventHandler? PropertyChanged;

    public CelulaValor()
    {
        InitializeComponent();
    }

    /// <summary>
    /// Recomputes on load so ValorAExibir also picks up a ValorFormatado set after the last Valor
    /// or Estilo change; no PropertyChanged is raised here.
    /// </summary>
    private void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
        AtualizaCor();
        AtualizaValorAExibir();
    }
}
