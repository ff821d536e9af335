using System.Windows.Media;

namespace ValraRen.Helpers.Extensions;

public static class BrushExtensions
{
    /// <summary>
    /// Retorna um novo SolidColorBrush com a opacidade definida.
    /// </summary>
    /// <param name="brush">Cor a ser ajustada.</param>
    /// <param name="opacity">Valor de opacidade entre [0, 1].</param>
    /// <returns>Novo SolidColorBrush com a opacidade aplicada.</returns>
    public static SolidColorBrush ApplyOpacity(this SolidColorBrush brush, double opacity)
    {
        if (brush is null)
            throw new ArgumentNullException(nameof(brush));

        if (opacity < 0 || opacity > 1)
            throw new ArgumentOutOfRangeException(nameof(opacity));

        // Alpha is opacity × 255 truncated, so 0.5 gives 127. RGB is kept and the original alpha
        // is discarded. A new brush is returned, so the input brush is never modified.
        return new SolidColorBrush(Color.FromArgb((byte)(opacity * 255), brush.Color.R, brush.Color.G, brush.Color.B));
    }
}
