/*
 * Holds one chart value with its period and, optionally, the previous period's and the previous
 * year's values for comparison. The formatted texts and evolutions are computed on each read from
 * the current fields through ValorFormatter and CalculadoraKPI.Evolucao. The constructor that is
 * used decides which comparisons are flagged visible.
 */
using ValraRen.Services;
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs;

public class ValorGraficoHistorico
{
    public ValorGraficoHistorico(string titulo, double valor, Periodo periodo, Func<double, string> valorFormatter)
    {
        Titulo = titulo;
        Valor = valor;
        Periodo = periodo;
        ValorFormatter = valorFormatter;
        // Without comparison data both flags are cleared, overriding the property initializers
        // that default to true.
        PeriodoAnteriorVisivel = false;
        AnoAnteriorVisivel = false;
    }

    public ValorGraficoHistorico(string titulo, double valor, Periodo periodo, double valorAnterior, Periodo periodoAnterior, Func<double, string> valorFormatter)
    {
        Titulo = titulo;
        Valor = valor;
        Periodo = periodo;
        ValorAnterior = valorAnterior;
        PeriodoAnterior = periodoAnterior;
        ValorFormatter = valorFormatter;
        PeriodoAnteriorVisivel = PeriodoAnterior is not null;
        AnoAnteriorVisivel = false;
    }

    public ValorGraficoHistorico(string titulo, double valor, Periodo periodo,
                                 double valorAnterior, Periodo periodoAnterior,
                                 double valorAnoAnterior, Periodo periodoAnoAnterior,
                                 Func<double, string> valorFormatter)
    {
        Titulo = titulo;
        Valor = valor;
        Periodo = periodo;
        ValorAnterior = valorAnterior;
        PeriodoAnterior = periodoAnterior;
        ValorAnoAnterior = valorAnoAnterior;
        PeriodoAnoAnterior = periodoAnoAnterior;
        ValorFormatter = valorFormatter;
        PeriodoAnteriorVisivel = PeriodoAnterior is not null;
        // The year-ago comparison is hidden when its period equals the previous period by
        // Periodo's != operator, so the same comparison isn't shown twice.
        AnoAnteriorVisivel = PeriodoAnoAnterior is not null && PeriodoAnoAnterior != PeriodoAnterior;
    }

    public string Titulo { get; set; }
    public double Valor { get; set; }
    /// <summary>
    /// This is recomputed on each read, and the class raises no change notification when Valor or
    /// ValorFormatter changes.
    /// </summary>
    public string ValorFormatado => ValorFormatter(Valor);
    public Periodo Periodo { get; set; }

    public double ValorAnterior { get; set; }
    public string ValorAnteriorFormatado => ValorFormatter(ValorAnterior);
    public Periodo? PeriodoAnterior { get; set; }
    /// <summary>
    /// This is computed even when the comparison is hidden; with the first constructor
    /// ValorAnterior is 0.
    /// </summary>
    public double Evolucao => CalculadoraKPI.Evolucao(Valor, ValorAnterior);
    public bool PeriodoAnteriorVisivel { get; set; } = true;

    public double ValorAnoAnterior { get; set; }
    public string ValorAnoAnteriorFormatado => ValorFormatter(ValorAnoAnterior);
    public Periodo? PeriodoAnoAnterior { get; set; }
    public double EvolucaoAno => CalculadoraKPI.Evolucao(Valor, ValorAnoAnterior);
    public bool AnoAnteriorVisivel { get; set; } = true;

    /// <summary>
    /// It is a public field; every constructor assigns it, which is why the null-forgiving default
    /// is used.
    /// </summary>
    public Func<double, string> ValorFormatter = default!;
}
