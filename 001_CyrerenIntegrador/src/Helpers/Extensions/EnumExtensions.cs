/*
 * Returns the Order of the OrdemAttribute on an enum member's field. It gives -1 when the value
 * matches no named member, such as a flag combination, when the field is missing, or when the
 * member has no such attribute.
 */
using Cyreren.Integrador.Model;
using System;
using System.Reflection;

namespace Cyreren.Integrador.Helpers.Extensions
{
    public static class EnumExtensions
    {
        public static int GetOrder(this Enum value)
        {

            Type type = value.GetType();

            string name = Enum.GetName(type, value);
            if (name == null)
            {
                return -1;
            }

            FieldInfo field = type.GetField(name);
            if (field == null)
            {
                return -1;
            }

            if (Attribute.GetCustomAttribute(field,
                typeof(OrdemAttribute)) is OrdemAttribute attr)
            {
                return attr.Order;
            }

            return -1;
        }

    }
}
