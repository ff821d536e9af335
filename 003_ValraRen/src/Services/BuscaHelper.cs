/*
 * Breaks a search string into lowercased words and drops a fixed list of short words. EhVisivel
 * then shows an item only if every remaining word occurs, ignoring accents, in at least one of the
 * values given to it. The terms are computed once in the constructor and reused on every call.
 */
using System;
using System.Linq;

namespace ValraRen.Services
{
    public class BuscaHelper
    {
        private string[] _termos;
        public string[] Termos => _termos;

        private static readonly string[] termosAIgnorar =
           new string[] { "o", "a", "os", "as", "um", "uma", "uns", "de", "do", "da" };

        public BuscaHelper(string termosBusca)
        {
            _termos = GetTermosBuscas(termosBusca);
        }

        private static string[] GetTermosBuscas(string termoBusca)
        {
            if (string.IsNullOrWhiteSpace(termoBusca))
            {
                // Blank input yields one empty term. Because IndexOf finds an empty string at
                // position 0, that term matches any value, as long as at least one value is
                // passed.
                return new[] { "" };
            }
            // Splitting on single spaces keeps empty entries. For example, "casa  da praia" gives
            // "casa", "", "praia" once "da" is removed, and the empty term matches anything.
            return termoBusca.Split(" ")
                             .Select(x => x.Trim().ToLower())
                             .Where(x => !termosAIgnorar.Any(termo => termo.Equals(x, StringComparison.CurrentCultureIgnoreCase)))
                             .ToArray();
        }

        public bool EhVisivel(params string[] valoresASeremPesquisados)
        {
            // The array is empty when every word was in the ignore list, as with "o da". In that
            // case everything is visible.
            if (_termos == null || _termos.Length == 0)
            {
                return true;
            }

            var compareInfo = System.Globalization.CultureInfo.InvariantCulture.CompareInfo;

            var valoresASeremPesquisadosFormatados = valoresASeremPesquisados.Select(x => x.Trim().ToLower()).ToArray();

            // Both sides are already lowercase, and IgnoreNonSpace also ignores accents, so the
            // term "cafe" matches "Café".
            return _termos.All(termo => valoresASeremPesquisadosFormatados.Any(keyword => compareInfo.IndexOf(keyword, termo, System.Globalization.CompareOptions.IgnoreNonSpace) > -1));

        }

    }
}
