namespace Cyreren.Helpers.Datas;

/// <summary>
/// Quarters of a year; ToString prints the number, so the values are 1–4.
/// </summary>
public enum eTrimestre
{
    Primeiro = 1,
    Segundo = 2,
    Terceiro = 3,
    Quarto = 4
}
