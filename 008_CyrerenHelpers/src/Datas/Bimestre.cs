/*
 * Models two-month periods, where bimonth n covers months 2n-1 and 2n of a year. The static
 * factories all end in GetBimestre(periodoTotal, ano, numero), which builds the full two months,
 * clips them to periodoTotal and returns null when they do not overlap. Overloads without a bound
 * pass DateOnly.MinValue through MaxValue, so they return the whole bimonth. The clipped range
 * goes to the second constructor, which stores it as given. Equality, hashing and ordering use
 * only Ano and NumeroBimestre.
 */
using Cyreren.Helpers.Extensions;

namespace Cyreren.Helpers.Datas;

public class Bimestre : PeriodoCalendario, IComparable<Bimestre>, IComparable
{
    public Bimestre(eBimestre numeroBimestre, int ano)
    {
        NumeroBimestre = numeroBimestre;
        Ano = ano;
        // Routes through the unbounded factory, which returns the whole bimonth, and copies its
        // dates.
        var bimestreCompleto = GetBimestre(ano, numeroBimestre)!;
        Inicial = bimestreCompleto.Inicial;
        Final = bimestreCompleto.Final;
    }

    public Bimestre(Periodo? periodoPermitido, eBimestre numeroBimestre, int ano)
    {
        NumeroBimestre = numeroBimestre;
        Ano = ano;
        // Stores the range as given, without checking it against the number and year; a null range
        // means MinValue through MaxValue.
        Inicial = periodoPermitido?.Inicial ?? DateOnly.MinValue;
        Final = periodoPermitido?.Final ?? DateOnly.MaxValue;
    }

    public static Bimestre?[] GetBimestres(
        Periodo? periodo)
    {
        if (periodo is null)
        {
            throw new ArgumentNullException(nameof(periodo));
        }

        var lista = new List<Bimestre?>();
        // Visits each year touched by periodo and each enum value; Enum.GetValues returns the
        // values in ascending order, so the array is chronological and only non-null entries are
        // added.
        var anos = Enumerable.Range(periodo.Inicial.Year, (periodo.Final.Year - periodo.Inicial.Year) + 1);

        foreach (var ano in anos)
        {
            foreach (eBimestre numeroBimestre in Enum.GetValues(typeof(eBimestre)))
            {
                var bimestre = GetBimestre(periodo, ano, numeroBimestre);
                if (bimestre is not null)
                {
                    lista.Add(bimestre);
                }
            }
        }

        return lista.ToArray();
    }

    public static Bimestre? GetBimestre(Periodo periodoTotal, DateOnly data)
    {
        var numeroBimestre = GetNumeroBimestre(data);
        return GetBimestre(periodoTotal, data.Year, numeroBimestre);
    }

    public static Bimestre? GetBimestre(DateOnly data)
    {
        var numeroBimestre = GetNumeroBimestre(data);
        return GetBimestre(new(DateOnly.MinValue, DateOnly.MaxValue), data.Year, numeroBimestre);
    }

    public override int PeriodosPorAno => 6;

    private static eBimestre GetNumeroBimestre(DateOnly data)
    {
        // Maps each bimonth to its first month and tests from the highest down, so the first match
        // wins; e.g. month 8 fails 11 and 9 and matches 7, giving Quarto.
        var vetorComoDicionario = new Dictionary<eBimestre, int>
                                  {{eBimestre.Primeiro, 1}, {eBimestre.Segundo, 3}, {eBimestre.Terceiro, 5}, {eBimestre.Quarto, 7}, {eBimestre.Quinto, 9}, {eBimestre.Sexto, 11}};
        var mes = data.Month;
        if (mes >= vetorComoDicionario[eBimestre.Sexto])
        {
            return eBimestre.Sexto;
        }

        if (mes >= vetorComoDicionario[eBimestre.Quinto])
        {
            return eBimestre.Quinto;
        }

        if (mes >= vetorComoDicionario[eBimestre.Quarto])
        {
            return eBimestre.Quarto;
        }

        if (mes >= vetorComoDicionario[eBimestre.Terceiro])
        {
            return eBimestre.Terceiro;
        }

        if (mes >= vetorComoDicionario[eBimestre.Segundo])
        {
            return eBimestre.Segundo;
        }

        return eBimestre.Primeiro;
    }

    public Bimestre GetBimestreAnterior()
    {
        static eBimestre GetNumeroBimestreAnterior(eBimestre numeroBimestre)
        {
            // Wraps Primeiro back to Sexto; the discard arm covers Sexto.
            var numeroBimestreAnterior = numeroBimestre switch
                                         {
                                             eBimestre.Primeiro => eBimestre.Sexto,
                                             eBimestre.Segundo => eBimestre.Primeiro,
                                             eBimestre.Terceiro => eBimestre.Segundo,
                                             eBimestre.Quarto => eBimestre.Terceiro,
                                             eBimestre.Quinto => eBimestre.Quarto,
                                             _ => eBimestre.Quinto
                                         };
            return numeroBimestreAnterior;
        }

        int GetAnoBimestreAnterior(eBimestre numeroBimestre, int ano)
        {
            // Only stepping back from Primeiro crosses into the previous year.
            return numeroBimestre == eBimestre.Primeiro ? ano - 1 : ano;
        }

        var numeroBimestreAnterior = GetNumeroBimestreAnterior(NumeroBimestre);
        // Builds the full previous bimonth, even when this one was clipped.
        return GetBimestre(GetAnoBimestreAnterior(NumeroBimestre, Ano), numeroBimestreAnterior)!;
    }

    public static Bimestre? GetBimestre(int ano, eBimestre numeroBimestre)
    {
        return GetBimestre(new(DateOnly.MinValue, DateOnly.MaxValue), ano, numeroBimestre);
    }

    public static Bimestre? GetBimestre(Periodo? periodoTotal, int ano, eBimestre numeroBimestre)
    {
        static Periodo GetBimestre(eBimestre numeroBimestre, int ano)
        {
            // The cast value n gives month n + (n - 1) = 2n - 1, e.g. 3 gives May; the end is the
            // last day of the following month.
            var mesInicial = (int)numeroBimestre + ((int)numeroBimestre - 1);
            var inicial = new DateOnly(ano, mesInicial, 1);
            var final = inicial.AddMonths(1).UltimoDiaDoMes();
            return new(inicial, final);
        }

        if (periodoTotal is null)
        {
            throw new ArgumentNullException(nameof(periodoTotal));
        }

        // A year outside periodoTotal's years throws ArgumentException instead of returning null.
        if (ano < periodoTotal.Inicial.Year || ano > periodoTotal.Final.Year)
        {
            throw new ArgumentException("Ano inválido");
        }

        var bimestre = GetBimestre(numeroBimestre, ano);

        // No overlap with periodoTotal yields null.
        if (periodoTotal.Inicial > bimestre.Final)
        {
            return null;
        }

        if (periodoTotal.Final < bimestre.Inicial)
        {
            return null;
        }

        // Trims the edges to the bound; e.g. a bound of 2023-02-15..2023-12-31 turns bimonth 1 of
        // 2023 into 2023-02-15..2023-02-28.
        if (bimestre.Inicial < periodoTotal.Inicial)
        {
            bimestre.Inicial = periodoTotal.Inicial;
        }

        if (bimestre.Final > periodoTotal.Final)
        {
            bimestre.Final = periodoTotal.Final;
        }

        return new(bimestre, numeroBimestre, ano);
    }

    public eBimestre NumeroBimestre { get; }

    public int Ano { get; private set; }

    public new int CompareTo(Bimestre? other)
    {
        // Unlike Ano, a null other throws here; ordering is by year, then by bimonth number.
        if (other is null)
        {
            throw new ArgumentNullException(nameof(other));
        }

        if (Ano > other.Ano)
        {
            return 1;
        }

        if (Ano < other.Ano)
        {
            return -1;
        }

        if (NumeroBimestre > other.NumeroBimestre)
        {
            return 1;
        }

        if (NumeroBimestre < other.NumeroBimestre)
        {
            return -1;
        }

        return 0;
    }

    public new int CompareTo(object? obj)
    {
        return CompareTo((Bimestre?)obj);
    }

    public override bool Equals(object? obj)
    {
        return obj is Bimestre other && Ano == other.Ano && NumeroBimestre == other.NumeroBimestre;
    }

    public override string ToString()
    {
        return $"{(int)NumeroBimestre}º bimestre de {Ano}";
    }

    public override string ToShortString()
    {
        // Drops the first two characters of the year, e.g. 2024 gives 24.
        return $"{(int)NumeroBimestre}º bi. {Ano.ToString()[2..]}";
    }

    public override int GetHashCode()
    {
        return HashCode.Combine(NumeroBimestre, Ano);
    }

    public override PeriodoCalendario GetPeriodoAnoAnterior()
    {
        return new Bimestre(NumeroBimestre, Ano - 1);
    }

    /// <summary>
    /// July plus August, 31 + 31 days, is the longest bimonth.
    /// </summary>
    public override int MaximoDias => 62;

    public override DateOnly GetUltimoDiaPossivelPeriodo(DateOnly data)
    {
        return GetBimestre(data)!.Final;
    }

    public override PeriodoCalendario GetPeriodoFromData(DateOnly data)
    {
        return GetBimestre(data)!;
    }

    public override PeriodoCalendario GetPeriodoFromData(DateOnly data, Periodo periodoPermitido)
    {
        // Throws when data's year is outside periodoPermitido's years, and gives null when data's
        // bimonth does not overlap it.
        return GetBimestre(periodoPermitido, data)!;
    }
}
