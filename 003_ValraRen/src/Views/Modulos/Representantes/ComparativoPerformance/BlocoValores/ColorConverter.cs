using System.Windows;
using System.Windows.Media;
using Cyreren.Services.Enums;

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
    
    public static SolidColorBrush GetColor(string colorName)
    {
        return (SolidColorBrush)Application.Current.FindResource(colorName);
    }
}
