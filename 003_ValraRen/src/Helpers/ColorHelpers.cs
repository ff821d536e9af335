/*
 * Returns a copy of a brush with the given opacity, so the caller's brush keeps its own opacity.
 */
using System;
using System.Windows.Media;

namespace ValraRen.Helpers;

public static class ColorHelpers
{
    public static Brush ApplyOpacity(this Brush corOriginal, double opacity)
    {
        if (corOriginal == null)
        {
            throw new ArgumentException(nameof(corOriginal));
        }

        // Both bounds are accepted, so 0 and 1 pass, while -0.1 or 1.2 throw.
        if (opacity is < 0 or > 1)
        {
            throw new Exception("Valor da opacidade deve ser entre 0 e 1");
        }
        
        Brush corRetorno = corOriginal.Clone();
        corRetorno.Opacity = opacity;

        return corRetorno;
    }
}
