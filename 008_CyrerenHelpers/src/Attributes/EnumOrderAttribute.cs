namespace Cyreren.Helpers.Attributes;

/// <summary>
/// Display order of an enum member, read by EnumExtensions.GetOrder.
/// </summary>
[AttributeUsage(AttributeTargets.Field)]
public class EnumOrderAttribute : Attribute
{
    public int Order { get; }

    public EnumOrderAttribute(int order)
    {
        Order = order;
    }
}
