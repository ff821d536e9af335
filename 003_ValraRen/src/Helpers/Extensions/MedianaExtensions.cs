namespace ValraRen.Helpers.Extensions;

public static class MedianaExtensions
{
    /// <summary>
    /// The typical band of an ordered sequence: the items around the median, from the
    /// (0.5 - var) to the (0.5 + var) quantile, so First and Last give its lower and upper bounds.
    /// The default band is the middle half. An empty sequence gives an empty band.
    /// </summary>
    public static IEnumerable<T> Mediana<T>(this IOrderedEnumerable<T> source, double var = 0.25)
    {
        var itens = source.ToList();
        if (itens.Count == 0) return [];

        var inicio = (int)Math.Floor(itens.Count * (0.5 - var));
        var fim = (int)Math.Ceiling(itens.Count * (0.5 + var));
        inicio = Math.Clamp(inicio, 0, itens.Count - 1);
        fim = Math.Clamp(fim, inicio + 1, itens.Count);

        return itens.GetRange(inicio, fim - inicio);
    }
}
