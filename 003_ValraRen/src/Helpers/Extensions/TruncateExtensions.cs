namespace ValraRen.Helpers.Extensions;

public static class TruncateExtensions
{
    /// <summary>
    /// The text cut to at most tamanhoMaximo characters (chart labels); shorter text as is.
    /// </summary>
    public static string Truncate(this string texto, int tamanhoMaximo) =>
        texto.Length <= tamanhoMaximo ? texto : texto[..tamanhoMaximo];
}
