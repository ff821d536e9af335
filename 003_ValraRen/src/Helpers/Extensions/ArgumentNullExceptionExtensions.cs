/*
 * Checks several arguments in one call, throwing ArgumentNullException at the first null, or also
 * at a blank string in the stricter variant.
 */
namespace ValraRen.Helpers.Extensions;

public static class ArgumentNullExceptionExtensions
{
    public static void ThrowIfNull(params object[] arguments)
    {
        foreach (var argument in arguments)
            ArgumentNullException.ThrowIfNull(argument);
    }

    public static void ThrowIfNullOrEmpty(params object[] arguments)
    {
        foreach (var argument in arguments)
        {
            if (argument is null)
                throw new ArgumentNullException(nameof(argument));

            // Whitespace-only strings count as blank too; every other non-null type passes.
            if (argument.GetType() == typeof(string) && string.IsNullOrWhiteSpace(argument as string))
                throw new ArgumentNullException(nameof(argument));
        }
    }
}
