namespace ValraRen.Helpers.Extensions;

public static class TypeExtensions
{
    /// <summary>
    /// Whether the type (or the type inside a Nullable) is a number.
    /// </summary>
    public static bool IsNumericType(this Type type) =>
        Type.GetTypeCode(Nullable.GetUnderlyingType(type) ?? type) is TypeCode.Byte or TypeCode.SByte or TypeCode.Int16
            or TypeCode.UInt16 or TypeCode.Int32 or TypeCode.UInt32 or TypeCode.Int64 or TypeCode.UInt64
            or TypeCode.Single or TypeCode.Double or TypeCode.Decimal;
}
