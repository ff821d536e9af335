/*
 * Immutable records that pair each number with its ready-made text, one by period and one with a
 * percentage.
 */
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Modulos.Historico.EvolucaoVendas;

public record PeriodoValor(
    Periodo Periodo,
    string NomePeriodo,
    string NomePeriodoResumido,
    double Valor,
    string ValorFormatado
);

public record EvolucaoValor(
    double Valor,
    string ValorFormatado,
    float Percentual
);
