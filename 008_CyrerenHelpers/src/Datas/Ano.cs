/*
 * Models one calendar year as a date range: setting NumeroAno resets it to 1 January through 31
 * December, while the Periodo constructor keeps a narrower range inside one year. GetAnos and the
 * bounded GetPeriodoFromData cut longer ranges into per-year pieces through that constructor.
 * Equality, hashing and ordering look only at the year number, so a partial year equals the full
 * one.
 */
using Cyreren.Helpers.Extensions;

namespace Cyreren.Helpers.Datas;

public class Ano : PeriodoCalendario, IComparable<Ano>, IComparable
{
    private int _numeroAno;

    public int NumeroAno
    {
        get => _numeroAno;
        set
        {
            _numeroAno = value;
            AtualizaPeriodo();
        }
    }

    public Ano(int ano)
    {
        NumeroAno = ano;
    }

    private void AtualizaPeriodo()
    {
        var inicial = new DateOnly(NumeroAno, 1, 1);
        // The last day is 1 January of the next year minus one day, e.g. 2024 gives 2024-12-31;
        // NumeroAno must stay below 9999 because DateOnly cannot hold year 10000.
        var final = new DateOnly(NumeroAno + 1, 1, 1).AddDays(-1);
        SetPeriodo(inicial, final);
    }

    public Ano(Periodo periodo)
    {
        ExceptionHelpers.ThrowIfNull(periodo);
        if (periodo.Inicial.Year != periodo.Final.Year)
        {
            throw new(message: "O período deve conter apenas um ano");
        }

        // The setter first fills the whole year, and SetPeriodo then overwrites it with the given
        // range; swapping these two lines would lose the partial range.
        NumeroAno = periodo.Inicial.Year;
        SetPeriodo(periodo.Clone());
    }

    public override int PeriodosPorAno => 1;

    public static IEnumerable<Ano> GetAnos(Periodo periodo)
    {
        // Because this is an iterator, the null check runs only when enumeration starts, not at
        // the call.
        ExceptionHelpers.ThrowIfNull(periodo);

        // The count is the year span plus one, e.g. 2022-03-10 to 2024-05-01 yields 2022, 2023 and
        // 2024.
        var anos = Enumerable.Range(periodo.Inicial.Year, (periodo.Final.Year - periodo.Inicial.Year) + 1);

        foreach (var ano in anos)
        {
            // Only the first year starts at periodo.Inicial and only the last ends at
            // periodo.Final; the years between are whole.
            var inicio = ano == periodo.Inicial.Year ? periodo.Inicial : new(ano, 1, 1);
            var fim = ano == periodo.Final.Year ? periodo.Final : new DateOnly(ano + 1, 1, 1).AddDays(-1);
            var periodo1 = new Periodo(inicio, fim);
            yield return new(periodo1);
        }
    }

    public override bool Equals(object? obj)
    {
        if (obj is not Ano other)
        {
            return false;
        }

        return NumeroAno == other.NumeroAno;
    }

    public bool Equals(Ano? other)
    {
        if (other is not { } other1)
        {
            return false;
        }

        return NumeroAno == other1.NumeroAno;
    }

    public override string ToString()
    {
        return NumeroAno.ToString();
    }

    public new int CompareTo(Ano? other)
    {
        // A null other ranks below every year.
        if (other is null)
        {
            return 1;
        }

        if (NumeroAno > other.NumeroAno)
        {
            return 1;
        }

        if (NumeroAno < other.NumeroAno)
        {
            return -1;
        }

        return 0;
    }

    public new int CompareTo(object? obj)
    {
        // A non-Ano argument makes the cast throw InvalidCastException.
        return CompareTo((Ano?)obj);
    }

    public override int GetHashCode()
    {
        return HashCode.Combine(_numeroAno);
    }

    public override PeriodoCalendario GetPeriodoAnoAnterior()
    {
        return new Ano(NumeroAno - 1);
    }

    public override int MaximoDias => 365;

    public override DateOnly GetUltimoDiaPossivelPeriodo(DateOnly data)
    {
        return data.UltimoDiaDoAno();
    }

    public override PeriodoCalendario GetPeriodoFromData(DateOnly data)
    {
        return new Ano(data.Year);
    }

    public override PeriodoCalendario GetPeriodoFromData(DateOnly data, Periodo periodoPermitido)
    {
        // Widens the allowed range to include data, then clips it to data's year; e.g. data
        // 2023-06-15 with 2022-04-01..2023-09-30 gives 2023-01-01..2023-09-30.
        var inicial = data <= periodoPermitido.Inicial ? data : periodoPermitido.Inicial;
        var final = data >= periodoPermitido.Final ? data : periodoPermitido.Final;
        inicial = inicial.Year < data.Year ? new DateOnly(data.Year, 1, 1) : inicial;
        final = final.Year > data.Year ? data.UltimoDiaDoAno() : final;
        return new Ano(new Periodo(inicial, final));
    }
}
