/*
 * Carries date-range changes from the calendar menu. RetornoMudancaData is a plain result holding
 * a range, its display name and a customized flag. DataAlteradaEventArgs reports a new range plus
 * two callbacks that compute the range before or after given start and end dates. Its default
 * callbacks shift the range by its own length and rebuild the name with GetRangeString, while
 * other constructors take the callbacks from the caller. FiltrosNovaAbaEventArgs carries only a
 * start and end date.
 */
namespace ValraRen.Views.Controls.CalendarMenu3;

using System;
using Cyreren.Helpers;
using Cyreren.Helpers.Extensions;

public class RetornoMudancaData
{
    public DateOnly DataInicial { get; set; }

    public DateOnly DataFinal { get; set; }

    public string NomePeriodo { get; set; }

    public bool PeriodoCustomizado { get; set; }

    /// <summary>
    /// Short form that marks the period as not customized.
    /// </summary>
    public RetornoMudancaData(DateOnly dataInicial, DateOnly dataFinal, string nomePeriodo) : this(dataInicial, dataFinal, nomePeriodo, false) { }

    public RetornoMudancaData(DateOnly dataInicial, DateOnly dataFinal, string nomePeriodo, bool periodoCustomizado)
    {
        this.DataInicial = dataInicial;
        this.DataFinal = dataFinal;
        this.NomePeriodo = nomePeriodo;
        this.PeriodoCustomizado = periodoCustomizado;
    }
}

public class DataAlteradaEventArgs : EventArgs
{
    public string NomePeriodo { get; set; }

    public DateOnly DataInicial { get; private set; }

    public DateOnly DataFinal { get; private set; }

    public bool PeriodoCustomizado { get; set; }

    /// <summary>
    /// Takes the current start and end dates and returns the previous range. The four-argument
    /// constructor installs a default shift, and the callback constructors store whatever the
    /// caller passes.
    /// </summary>
    public Func<DateOnly, DateOnly, RetornoMudancaData> GetDataAnterior { get; set; }

    public Func<DateOnly, DateOnly, RetornoMudancaData> GetProximaData { get; set; }

    public DataAlteradaEventArgs(string nomePeriodo, DateOnly dataInicial, DateOnly dataFinal) : this(nomePeriodo, dataInicial, dataFinal, false) { }

    public DataAlteradaEventArgs(string nomePeriodo, DateOnly dataInicial, DateOnly dataFinal, bool periodoCustomizado)
    {
        this.NomePeriodo = nomePeriodo;
        this.DataInicial = dataInicial;
        this.DataFinal = dataFinal;
        this.PeriodoCustomizado = periodoCustomizado;

        // The lambda works on its own date parameters, not the constructor's. It captures the
        // constructor's periodoCustomizado, so setting the property later does not change its
        // result.
        this.GetDataAnterior = (dataInicial, dataFinal) =>
        {
            // Both ends move back by the same count, so the span keeps its length. For example, a
            // count of 7 takes 8..14 to 1..7.
            var diasDiff = dataInicial.DiasAte(dataFinal);

            var novaDataInicial = dataInicial.AddDays(-diasDiff);
            var novaDataFinal = dataFinal.AddDays(-diasDiff);

            var novoNomePeriodo = DateTimeHelpers.GetRangeString(novaDataInicial, novaDataFinal);

            return new RetornoMudancaData(novaDataInicial, novaDataFinal, novoNomePeriodo, periodoCustomizado);
        };

        this.GetProximaData = (dataInicial, dataFinal) =>
        {
            var diasDiff = dataInicial.DiasAte(dataFinal);

            // Mirrors the previous-range shift, moving both ends forward by the same count.
            var novaDataInicial = dataInicial.AddDays(diasDiff);
            var novaDataFinal = dataFinal.AddDays(diasDiff);

            var novoNomePeriodo = DateTimeHelpers.GetRangeString(novaDataInicial, novaDataFinal);

            return new RetornoMudancaData(novaDataInicial, novaDataFinal, novoNomePeriodo, periodoCustomizado);
        };
    }

    /// <summary>
    /// Keeps the caller's shift callbacks and marks the period as not customized.
    /// </summary>
    public DataAlteradaEventArgs(string nomePeriodo, DateOnly dataInicial, DateOnly dataFinal, Func<DateOnly, DateOnly, RetornoMudancaData> getDataAnterior, Func<DateOnly, DateOnly, RetornoMudancaData> getProximaData) : this(nomePeriodo, dataInicial, dataFinal, getDataAnterior, getProximaData, false) { }

    public DataAlteradaEventArgs(string nomePeriodo, DateOnly dataInicial, DateOnly dataFinal, Func<DateOnly, DateOnly, RetornoMudancaData> getDataAnterior, Func<DateOnly, DateOnly, RetornoMudancaData> getProximaData, bool periodoCustomizado)
    {
        this.NomePeriodo = nomePeriodo;
        this.DataInicial = dataInicial;
        this.DataFinal = dataFinal;
        this.GetDataAnterior = getDataAnterior;
        this.GetProximaData = getProximaData;
        this.PeriodoCustomizado = periodoCustomizado;
    }
}

public class FiltrosNovaAbaEventArgs : EventArgs
{
    public DateOnly DataInicial { get; private set; }

    public DateOnly DataFinal { get; private set; }

    public FiltrosNovaAbaEventArgs(DateOnly dataInicial, DateOnly dataFinal)
    {
        this.DataInicial = dataInicial;
        this.DataFinal = dataFinal;
    }
}
