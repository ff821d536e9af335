using System.Windows;
using System.Windows.Media;

namespace ValraRen.Views.Modulos.Representantes.ComparativoPerformance.BlocoValores;

public static class ColorConverter
{
    /// <summary>
    /// Resolved once on first use of the class; a missing key throws then, and later resource
    /// changes are ignored.
    /// </summary>
    private static readonly SolidColorBrush DinheiroPositivo = GetColor("DinheiroPositivo");
    private static readonly SolidColorBrush CorNumeroNegativoSolid = GetColor("NumeroNegativo");
    private static readonly SolidColorBrush CorNumeroNeutroSolid = GetColor("NumeroNeutro");
    private static readonly SolidColorBrush CorTexto = GetColor("Texto");
    
    /// <summary>
    /// Colour of a card's value: a negative value takes the negative colour, zero the neutral one,
    /// a positive money value the money colour and any other value the text colour.
    /// </summary>
    public static SolidColorBrush GetCorValor(ValraRen.Model.eFormatoValor formatoValor, double valor)
    {
        if (valor < 0)
            return CorNumeroNegativoSolid;
        if (valor == 0)
            return CorNumeroNeutroSolid;
        return formatoValor == ValraRen.Model.eFormatoValor.Dinheiro ? DinheiroPositivo : CorTexto;
    }

    public static SolidColorBrush GetColor(string colorName)
    {
        return (SolidColorBrush)Application.Current.FindResource(colorName);
    }
}
