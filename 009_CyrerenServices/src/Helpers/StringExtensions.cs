namespace Cyreren.Services.Helpers;

public static class StringExtensions
{
    /// <summary>
    /// True when the text is made of digits only (and is not empty), so it fits an unsigned number.
    /// </summary>
    public static bool IsNumeric(this string texto)
    {
        return !string.IsNullOrEmpty(texto) && texto.All(char.IsAsciiDigit);
    }
}
