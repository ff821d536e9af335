using ValraRen.Services;

namespace ValraRen.Storages;

/// <summary>
/// The one ThemeService of the program, made by the start from the saved theme preference.
/// </summary>
public static class ThemeStorage
{
    private static ThemeService? _theme;

    public static void SetTheme(ThemeService theme) => _theme = theme;

    public static ThemeService GetTheme() =>
        _theme ?? throw new InvalidOperationException("O tema ainda não foi configurado.");
}
