namespace ValraRen.Configuration;

/// <summary>
/// Server addresses and keys. Each address keeps its default and is read through a setting: the
/// environment variable CYREREN_&lt;HOST&gt; (host without ".example", upper case, "-" and "." as
/// "_"; CYREREN_CRM_API for crm-api.example) holds the origin that replaces the default one; the
/// path is kept.
/// </summary>
public static class Settings
{
    public static string API_URL => Endereco("https://crm-api.example");

    /// <summary>
    /// Google Maps key; none ships with the program.
    /// </summary>
    public static string GOOGLE_MAPS_KEY => Environment.GetEnvironmentVariable("CYREREN_GOOGLE_MAPS_KEY") ?? "";

    public static string Endereco(string url)
    {
        var uri = new Uri(url);
        var host = uri.Host.EndsWith(".example") ? uri.Host[..^".example".Length] : uri.Host;
        host = host switch
        {
            "maps.googleapis.com" => "google_maps",
            _ => host
        };
        var origem = Environment.GetEnvironmentVariable("CYREREN_" + host.ToUpperInvariant().Replace('-', '_').Replace('.', '_'));
        if (string.IsNullOrWhiteSpace(origem))
            return url;
        return origem.TrimEnd('/') + url[uri.GetLeftPart(UriPartial.Authority).Length..];
    }
}
