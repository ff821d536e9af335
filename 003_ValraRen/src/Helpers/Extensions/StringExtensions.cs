namespace ValraRen.Helpers.Extensions;

public static class StringExtensions
{
    /// <summary>
    /// The digits of the text only (a tax id without its mask).
    /// </summary>
    public static string RemoveNonNumeric(this string texto) => new(texto.Where(char.IsDigit).ToArray());
}
