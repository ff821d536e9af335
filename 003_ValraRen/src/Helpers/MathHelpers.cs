/*
 * Finds which of numeroParcelas equal-width bands of the range valorInicial to valorFinal contains
 * a value, returning the band's zero-based index.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Helpers;

public static class MathHelpers
{
    /// <summary>
    /// A value outside the range throws before the band count and bounds are checked.
    /// </summary>
    public static int GetParcela(double valor, double valorInicial, double valorFinal, int numeroParcelas)
    {
        if (valor < valorInicial || valor > valorFinal)
            throw new ArgumentOutOfRangeException(nameof(valor));
        
        ArgumentOutOfRangeException.ThrowIfZero(numeroParcelas);
        
        ArgumentOutOfRangeException.ThrowIfGreaterThan(valorInicial, valorFinal);

        // The array holds each band's lower bound. For the range 0 to 100 in 4 bands it holds 0,
        // 25, 50 and 75.
        double[] parcelas = GetParcelas().ToArray();

        // Scanning from the top returns the highest lower bound not above the value. So 60 gives
        // band 2, and 100 gives band 3, because the final bound belongs to the last band.
        for (int parcela = numeroParcelas - 1; parcela >= 0; parcela--)
        {
            if (parcelas[parcela] <= valor)
                return parcela;
        }

        return 0;

        IEnumerable<double> GetParcelas()
        {
            double intervalo = valorFinal - valorInicial;
            double tamanhoParcela = intervalo / numeroParcelas;

            for (int i = 0; i < numeroParcelas; i++)
                yield return valorInicial + (i * tamanhoParcela);
        }
    }
}
