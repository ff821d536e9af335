namespace ValraRen.Helpers;

/// <summary>How <see cref="RangeStringExtensions.GetRangeString"/> writes the dates.</summary>
public class RangeStringOptions
{
    /// <summary>Writes the year too (dd/MM/yyyy instead of dd/MM).</summary>
    public bool IncluiAno { get; init; }
}

public static class RangeStringExtensions
{
    /// <summary>
    /// A date range as the module screens caption it: "01/03 a 07/03", or a single date when both
    /// ends are the same day.
    /// </summary>
    public static string GetRangeString(this DateOnly dataInicial, DateOnly dataFinal, RangeStringOptions opcoes)
    {
        var formato = opcoes.IncluiAno ? "dd/MM/yyyy" : "dd/MM";
        return dataInicial == dataFinal
            ? dataInicial.ToString(formato)
            : $"{dataInicial.ToString(formato)} a {dataFinal.ToString(formato)}";
    }
}
