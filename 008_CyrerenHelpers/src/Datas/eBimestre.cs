namespace Cyreren.Helpers.Datas;

/// <summary>
/// Two-month blocks of a year. Bimestre computes the first month as 2n−1, so the values are 1–6.
/// </summary>
public enum eBimestre
{
    Primeiro = 1,
    Segundo = 2,
    Terceiro = 3,
    Quarto = 4,
    Quinto = 5,
    Sexto = 6
}
