/*
 * Keeps a fixed table of the 27 federative units with their coordinates as text, built once into a
 * dictionary keyed by code. The lookup trims the code and ignores case, and returns null for
 * anything not in the table.
 */
namespace Cyreren.Helpers;

/// <summary>
/// Map position of a Brazilian state (its capital), with invariant-culture coordinates.
/// </summary>
public class LocalizacaoEstado
{
    public string UF { get; }
    /// <summary>
    /// Stored as text with a dot separator; for example, "-23.55" for SP, where a negative value
    /// lies south of the equator.
    /// </summary>
    public string Latitude { get; }
    public string Longitude { get; }

    /// <summary>
    /// Private, so the only instances are the table entries, reached through GetLocalizacaoEstado.
    /// </summary>
    private LocalizacaoEstado(string uf, string latitude, string longitude)
    {
        UF = uf;
        Latitude = latitude;
        Longitude = longitude;
    }

    /// <summary>
    /// ToDictionary throws on a duplicate code, even one in another case, which makes the class
    /// fail on first use. OrdinalIgnoreCase lets "sp" find "SP".
    /// </summary>
    private static readonly Dictionary<string, LocalizacaoEstado> Estados = new[]
    {
        new LocalizacaoEstado("AC", "-9.97", "-67.81"), new LocalizacaoEstado("AL", "-9.67", "-35.74"),
        new LocalizacaoEstado("AP", "0.03", "-51.07"), new LocalizacaoEstado("AM", "-3.12", "-60.02"),
        new LocalizacaoEstado("BA", "-12.97", "-38.50"), new LocalizacaoEstado("CE", "-3.73", "-38.52"),
        new LocalizacaoEstado("DF", "-15.79", "-47.88"), new LocalizacaoEstado("ES", "-20.32", "-40.34"),
        new LocalizacaoEstado("GO", "-16.68", "-49.25"), new LocalizacaoEstado("MA", "-2.53", "-44.30"),
        new LocalizacaoEstado("MT", "-15.60", "-56.10"), new LocalizacaoEstado("MS", "-20.44", "-54.65"),
        new LocalizacaoEstado("MG", "-19.92", "-43.94"), new LocalizacaoEstado("PA", "-1.46", "-48.50"),
        new LocalizacaoEstado("PB", "-7.12", "-34.86"), new LocalizacaoEstado("PR", "-25.43", "-49.27"),
        new LocalizacaoEstado("PE", "-8.05", "-34.88"), new LocalizacaoEstado("PI", "-5.09", "-42.80"),
        new LocalizacaoEstado("RJ", "-22.91", "-43.17"), new LocalizacaoEstado("RN", "-5.79", "-35.21"),
        new LocalizacaoEstado("RS", "-30.03", "-51.23"), new LocalizacaoEstado("RO", "-8.76", "-63.90"),
        new LocalizacaoEstado("RR", "2.82", "-60.67"), new LocalizacaoEstado("SC", "-27.59", "-48.55"),
        new LocalizacaoEstado("SP", "-23.55", "-46.63"), new LocalizacaoEstado("SE", "-10.91", "-37.07"),
        new LocalizacaoEstado("TO", "-10.18", "-48.33"),
    }.ToDictionary(e => e.UF, StringComparer.OrdinalIgnoreCase);

    /// <summary>
    /// Looks the state up by its two-letter code (as the sales database stores Estado.Nome);
    /// null when unknown.
    /// </summary>
    public static LocalizacaoEstado? GetLocalizacaoEstado(string uf)
    {
        // The null check comes before Trim, which would otherwise throw. " SP " trims to "SP" and
        // is found, while "" or "XX" give null.
        return uf != null && Estados.TryGetValue(uf.Trim(), out var estado) ? estado : null;
    }
}
