using System.Collections.ObjectModel;

namespace ValraRen.Helpers.Extensions;

public static class ObservableCollectionExtensions
{
    /// <summary>Adds each value in order (the chart series the module screens refill).</summary>
    public static void AddRange<T>(this ObservableCollection<T> colecao, IEnumerable<T> valores)
    {
        foreach (var valor in valores)
            colecao.Add(valor);
    }
}
