namespace Cyreren.Helpers;

public static class ExceptionHelpers
{
    /// <summary>
    /// Throws ArgumentNullException when the argument is null.
    /// </summary>
    public static void ThrowIfNull(object? argumento, [System.Runtime.CompilerServices.CallerArgumentExpression(nameof(argumento))] string? nome = null)
    {
        ArgumentNullException.ThrowIfNull(argumento, nome);
    }
}
