using System;

namespace Cyreren.Core.Helpers
{
    /// <summary>
    /// Server addresses keep their default and are read through a setting: the environment variable
    /// CYREREN_&lt;HOST&gt; (host without ".example", upper case, "-" and "." as "_"; CYREREN_CRM_API for
    /// crm-api.example) holds the origin that replaces the default one; the path is kept.
    /// </summary>
    public static class Enderecos
    {
        public static string Resolve(string url)
        {
            var uri = new Uri(url);
            var host = uri.Host.EndsWith(".example") ? uri.Host.Substring(0, uri.Host.Length - ".example".Length) : uri.Host;
            var origem = Environment.GetEnvironmentVariable("CYREREN_" + host.ToUpperInvariant().Replace('-', '_').Replace('.', '_'));
            if (String.IsNullOrWhiteSpace(origem))
                return url;
            return origem.TrimEnd('/') + url.Substring(uri.GetLeftPart(UriPartial.Authority).Length);
        }
    }
}
