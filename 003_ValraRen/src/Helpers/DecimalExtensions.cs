/*
 * Formats a decimal as Brazilian currency with pt-BR rules whatever the thread culture, so 1234.5
 * gives "R$ 1.234,50".
 */
using System.Globalization;

namespace ValraRen.Helpers;

public static class DecimalExtensions
{
    public static string ConverteMoeda(this decimal texto)
    {
        CultureInfo cultura = CultureInfo.GetCultureInfo("pt-BR");
        return texto.ToString("C", cultura);
    }
}
