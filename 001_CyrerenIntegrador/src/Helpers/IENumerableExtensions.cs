/*
 * Returns the largest value in the dictionary, or 0 when it is empty, where Max would throw.
 */
using System.Collections.Generic;
using System.Linq;

namespace Cyreren.Integrador.Helpers
{
    public static class IENumerableExtensions
    {
        public static int MaxOrDefault(this Dictionary<string, int> lista)
        {
            if (lista.Count() == 0) return 0;

            return lista.Max(l => l.Value);
        }
    }
}
