/*
 * Returns the value stored under the key, or the type's default (null, 0, false) when the key is
 * absent.
 */
using System.Collections.Generic;

namespace Cyreren.Integrador.Helpers.Extensions
{
    public static class DictionaryExtensions
    {
        public static TValue GetValueOrDefault<TKey, TValue>(this IDictionary<TKey, TValue> dictionary, TKey key)
        {
            return dictionary.TryGetValue(key, out TValue resultado) ? resultado : default(TValue);
        }
    }
}
