/*
 * Turns a list of period values into rows that compare each period with the one before it and with
 * the entry one year back. GetEvolucao sorts PeriodoValor items by Periodo, walks them by index,
 * and yields one PeriodoEvolucao per item carrying the raw values, their formatted strings and
 * both evolution figures.
 */
using ValraRen.Services;
using Cyreren.Helpers.Datas;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs.TipoHistorico;

public class PeriodoEvolucao : TabelaEvolucao
{
    public Periodo Periodo { get; set; }

    public object? Valor { get; set; }
    public string? ValorFormatado { get; set; }

    public object? ValorPeriodoAnterior { get; set; }
    public string? ValorPeriodoAnteriorFormatado { get; set; }
    public float EvolucaoPeriodoAnterior { get; set; }

    public object? ValorAnoAnterior { get; set; }
    public string? ValorAnoAnteriorFormatado { get; set; }
    public float EvolucaoAnoAnterior { get; set; }

    public PeriodoEvolucao(Periodo periodo, object? valor, string? valorFormatado, object? valorMesAnterior, string? valorMesAnteriorFormatado, float evolucaoMesAnterior, object? valorAnoAnterior, string? valorAnoAnteriorFormatado, float evolucaoAnoAnterior)
    {
        Periodo = periodo;
        Valor = valor;
        ValorFormatado = valorFormatado;
        ValorPeriodoAnterior = valorMesAnterior;
        ValorPeriodoAnteriorFormatado = valorMesAnteriorFormatado;
        EvolucaoPeriodoAnterior = evolucaoMesAnterior;
        ValorAnoAnterior = valorAnoAnterior;
        ValorAnoAnteriorFormatado = valorAnoAnteriorFormatado;
        EvolucaoAnoAnterior = evolucaoAnoAnterior;
    }

    public static IEnumerable<PeriodoEvolucao> GetEvolucao(IList<PeriodoValor> periodosValores, System.Func<double, string> stringFormatter, int periodosPorAno)
    {
        // Sorting makes list neighbours into period neighbours, and the index offsets below rely
        // on this, so a gap in the periods shifts which entry counts as the year-ago match.
        var periodosOrdenados = periodosValores.OrderBy(x => x.Periodo).ToList();

        for (var i = 0; i < periodosOrdenados.Count; i++)
        {
            var valor = periodosOrdenados[i];
            var valorPeriodoAnterior = (i > 0) ? periodosOrdenados[i - 1] : null;
            // Example with periodosPorAno 12: at i 13 the previous row is index 12 and the
            // year-ago row is index 1; at i 5 there is no year-ago row, so zero is used for its
            // value and string.
            var valorAnoAnterior = (i >= periodosPorAno) ? periodosOrdenados[i - periodosPorAno] : null;

            // Putting the values in dynamic variables makes the Evolucao calls bind at runtime,
            // and their dynamic results are converted to float when passed to the constructor.
            dynamic valorPeriodoAnteriorDynamic = System.Convert.ToDouble(valorPeriodoAnterior?.Valor ?? 0);
            dynamic valorAnoAnteriorDynamic = System.Convert.ToDouble(valorAnoAnterior?.Valor ?? 0);
            var evolucaoPeriodoAnterior = CalculadoraKPI.Evolucao(System.Convert.ToDouble(valor.Valor), valorPeriodoAnteriorDynamic);
            var evolucaoAnoAnterior = CalculadoraKPI.Evolucao(System.Convert.ToDouble(valor.Valor), valorAnoAnteriorDynamic);

            yield return new PeriodoEvolucao(valor.Periodo,
                                             valor.Valor,
                                             stringFormatter(System.Convert.ToDouble(valor.Valor)),
                                             valorPeriodoAnterior?.Valor ?? 0,
                                             stringFormatter(System.Convert.ToDouble(valorPeriodoAnterior?.Valor ?? 0)),
                                             evolucaoPeriodoAnterior,
                                             valorAnoAnterior?.Valor ?? 0,
                                             stringFormatter(System.Convert.ToDouble(valorAnoAnterior?.Valor ?? 0)),
                                             evolucaoAnoAnterior);
        }
    }
}

/// <summary>
/// Input pair for GetEvolucao; Valor is untyped but must be convertible to double there.
/// </summary>
public class PeriodoValor
{
    public PeriodoValor(Periodo periodo, object valor)
    {
        Periodo = periodo;
        Valor = valor;
    }

    public Periodo Periodo { get; set; }

    public object Valor { get; set; }
}
