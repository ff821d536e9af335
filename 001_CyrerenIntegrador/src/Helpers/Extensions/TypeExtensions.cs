/*
 * A type counts as numeric when its lowercased name is in the list, so Int32 and Decimal match but
 * nullable types (named "Nullable`1") don't; a null type throws ArgumentException.
 */
using System;
using System.Linq;

namespace Cyreren.Integrador.Helpers.Extensions
{
    public static class TypeExtensions
    {
        public static bool IsNumericType(this Type tipo)
        {
            if (tipo == null)
                throw new ArgumentException("Tipo obrigatório", "tipo");

            string nomeTipo = tipo.Name.ToLower();
            string[] numericTypes = new[] { "byte", "sbyte", "uint16", "uint32", "uint64", "int16", "int32", "int64", "decimal", "double", "single", "float" };

            return numericTypes.Contains(nomeTipo);
        }
    }
}
