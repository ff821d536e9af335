/*
 * Parses a colour string such as "#FF0000" into a SolidColorBrush. Text that BrushConverter cannot
 * read makes it throw.
 */
using System.Windows.Media;

namespace ValraRen.Helpers;

public static class HexToBrushExtension
{
    public static SolidColorBrush ToBrush(this string value)
    {
        return (SolidColorBrush)new BrushConverter().ConvertFromString(value);
    }
}
