/*
 * Reads attributes attached to enum members through reflection: the value's member name is
 * resolved, its field fetched, and a DescriptionAttribute or EnumOrderAttribute read from that
 * field.
 */
using System;
using System.ComponentModel;
using System.Reflection;
using Cyreren.Helpers.Attributes;

namespace Cyreren.Helpers.Extensions
{
    public static class EnumExtensions
    {
        public static string GetDescription(this Enum value)
        {
            Type tipo = value.GetType();
            // Enum.GetName returns null when the value matches no named member, such as an
            // undefined cast or a combined flags value, which sends it to the empty fallback.
            string nome = Enum.GetName(tipo, value);

            if (nome != null)
            {
                FieldInfo campo = tipo.GetField(nome);

                if (campo != null)
                {
                    var atributo = Attribute.GetCustomAttribute(campo, typeof(DescriptionAttribute)) as DescriptionAttribute;

                    if (atributo != null)
                    {
                        return atributo.Description;
                    }
                }
            }

            // Reached when there is no named member, no field or no description attribute.
            return "";
        }

        public static int GetOrder(this Enum value)
        {
            Type tipo = value.GetType();
            string nome = Enum.GetName(tipo, value);

            // -1 marks a missing order, so callers must not treat it as a real position.
            if (nome == null)
            {
                return -1;
            }

            FieldInfo campo = tipo.GetField(nome);

            if (campo == null)
            {
                return -1;
            }

            var atributo = Attribute.GetCustomAttribute(campo, typeof(EnumOrderAttribute)) as EnumOrderAttribute;

            if (atributo == null)
            {
                return -1;
            }

            return atributo.Order;
        }
    }
}
