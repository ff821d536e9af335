using System;

namespace Cyreren.Integrador.Model
{
    /// <summary>
    /// Display order of an import destination.
    /// </summary>
    [AttributeUsage(AttributeTargets.Field)]
    public class OrdemAttribute : Attribute
    {
        public int Order { get; }

        public OrdemAttribute(int order)
        {
            Order = order;
        }
    }

    /// <summary>
    /// Starts a new group in the list of import destinations.
    /// </summary>
    [AttributeUsage(AttributeTargets.Field)]
    public class SeparatorAttribute : Attribute { }

    /// <summary>
    /// An import destination that the layout must map.
    /// </summary>
    [AttributeUsage(AttributeTargets.Field)]
    public class ObrigatorioAttribute : Attribute { }
}
