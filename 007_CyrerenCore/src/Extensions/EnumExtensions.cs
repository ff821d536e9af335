/*
 * Reads the DescriptionAttribute text of an enum member by turning the value into its field name
 * and using reflection on that field. A value with no name, field or attribute gives null.
 */
using System;
using System.ComponentModel;
using System.Reflection;

namespace Cyreren.Core.Extensions
{
    public static class EnumExtensions
    {
        public static String GetDescription(this Enum value)
        {
            Type type = value.GetType();
            // GetName returns null for a value that matches no defined member, such as a cast
            // integer or a combined flags value, so such values end at the final null.
            string name = Enum.GetName(type, value);
            if (name != null)
            {
                FieldInfo field = type.GetField(name);
                if (field != null)
                {
                    DescriptionAttribute attr =
                           Attribute.GetCustomAttribute(field,
                             typeof(DescriptionAttribute)) as DescriptionAttribute;
                    if (attr != null)
                    {
                        return attr.Description;
                    }
                }
            }
            return null;
        }
    }
}
