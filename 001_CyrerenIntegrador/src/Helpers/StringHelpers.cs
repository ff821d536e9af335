/*
 * Finds the longest prefix that every string in an array shares, with trailing whitespace removed.
 * A null or empty array gives an empty string.
 */
using System;
using System.Linq;

namespace Cyreren.Integrador.Helpers
{
    public static class StringHelpers
    {
        public static string EncontrarTextoComum(string[] strings)
        {
            if (strings == null || strings.Length == 0)
                return "";

            int minLength = strings.Min(s => s.Length);
            char[] commonChars = new char[minLength];
            int commonLength = 0;

            for (int i = 0; i < minLength; i++)
            {
                char currentChar = strings[0][i];
                if (strings.All(s => s[i] == currentChar))
                {
                    commonChars[i] = currentChar;
                    commonLength = i + 1;
                    continue;
                }
                break;
            }

            // For example, "Pedido A" and "Pedido B" match through index 6, giving "Pedido ",
            // which is trimmed to "Pedido".
            return new string(commonChars, 0, commonLength).TrimEnd();
        }
    }
}
