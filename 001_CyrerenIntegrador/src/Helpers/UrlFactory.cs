/*
 * Collects query parameters and appends them to a base URL. GetFullUrl URL-encodes each key and
 * value and joins them with '&' after a '?', so key "q" with value "a b" gives "?q=a+b". With no
 * parameters the base URL is returned unchanged. Adding a key twice throws, because the parameters
 * are kept in a Dictionary.
 */
using System.Collections.Generic;
using System.Linq;
using System.Net;

namespace Cyreren.Integrador.Helpers
{
    public class UrlFactory
    {
        private Dictionary<string, string> _parameters;
        private string _url;

        public UrlFactory(string url)
        {
            _url = url;
            _parameters = new Dictionary<string, string>();
        }

        public void AddParameter(string key, string value)
        {
            _parameters.Add(key, value);
        }

        public string GetFullUrl()
        {
            string urlRetorno = _url;

            if (_parameters.Count == 0)
                return urlRetorno;

            var parameters = _parameters.Select(parameter =>
            {
                var key = WebUtility.UrlEncode(parameter.Key);
                
                var value = WebUtility.UrlEncode(parameter.Value);
                return $"{key}={value}";
            });

            urlRetorno += "?" + string.Join("&", parameters);

            return urlRetorno;
        }
    }
}
