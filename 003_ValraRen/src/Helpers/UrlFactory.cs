using System.Net;

namespace ValraRen.Helpers;

/// <summary>
/// Fabrica de URL, monta a URL de forma dinamica.
/// </summary>
public class UrlFactory
{
    /// <summary>
    /// Keys must be unique, because Dictionary.Add throws ArgumentException on a repeated key.
    /// </summary>
    private readonly Dictionary<string, string> _parameters;
    private readonly Uri _url;

    public UrlFactory(Uri url)
    {
        _url = url;
        _parameters = [];
    }

    /// <summary>
    /// Adiciona parametros na URL.
    /// </summary>
    /// <param name="key">Chave</param>
    /// <param name="value">Valor</param>
    public void AddParameter(string key, string value)
    {
        _parameters.Add(key, value);
    }

    /// <summary>
    /// Monta a URL.
    /// </summary>
    public Uri GetFullUrl()
    {
        Uri url = _url;

        // With no parameters the base URI is returned as is, without a trailing "?".
        if (_parameters.Count == 0)
            return url;

        var consultaString = _parameters.Select(parameter =>
        {
            string key = WebUtility.UrlEncode(parameter.Key)!;
            string value = WebUtility.UrlEncode(parameter.Value)!;
            return $"{key}={value}";
        });

        return new Uri($"{url}?{string.Join("&", consultaString)}");
    }
}
