namespace Cyreren.Helpers.Datas;

/// <summary>
/// Halves of a year; ToString prints the number, so the values are 1–2.
/// </summary>
public enum eSemestre
{
    Primeiro = 1,
    Segundo = 2
}
