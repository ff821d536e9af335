/*
 * Turns a value into display text for a chosen eFormatoValor, using the current culture for
 * currency, numbers, dates and percentages. A null value gives an empty string.
 */
using ValraRen.Model;
using System;

namespace ValraRen.Helpers;

public static class FormatoValorHelpers
{
    public static string GetValorFormatado(object valor, eFormatoValor formato)
    {
        if (valor is null)
            return "";

        // Values pass through Convert first, so the numeric string "12" works, but non-numeric
        // text throws FormatException. Numerico rounds to the nearest Int32 with ties to even, so
        // 2.5 shows as 2. The final ?? covers a ToString that returns null.
        return formato switch
        {
            eFormatoValor.Dinheiro => string.Format("{0:C}", Convert.ToDecimal(valor)),
            eFormatoValor.Numerico => string.Format("{0:n0}", Convert.ToInt32(valor)),
            eFormatoValor.DecimalUmaCasa => string.Format("{0:n1}", Convert.ToDouble(valor)),
            eFormatoValor.DecimalDuasCasas => string.Format("{0:n2}", Convert.ToDouble(valor)),
            eFormatoValor.Data => string.Format("{0:d}", valor),
            eFormatoValor.PercentualUmaCasa => string.Format("{0:P1}", Convert.ToDouble(valor)),
            eFormatoValor.Texto => valor.ToString(),
            _ => valor.ToString()
        } ?? "";
    }
}
