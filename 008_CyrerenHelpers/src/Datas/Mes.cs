/*
 * Models a calendar month as a date range that both the NumeroMes and Ano setters rebuild from the
 * first to the last day of the month, with Ano limited to 1 through 2500. The three-argument
 * constructor and GetMes(data, periodoPermitido) then narrow that range to an allowed period.
 * Equality, hashing and ordering use only month and year, so a narrowed month equals the full one.
 */
using System.ComponentModel;
using Cyreren.Helpers.Extensions;

namespace Cyreren.Helpers.Datas;

public class Mes : PeriodoCalendario, IComparable<Mes>, IComparable, IEquatable<Mes>
{
    public enum eMes
    {
        [Description("Janeiro")]
        Janeiro = 1,

        [Description("Fevereiro")]
        Fevereiro = 2,

        [Description("Março")]
        Marco = 3,

        [Description("Abril")]
        Abril = 4,

        [Description("Maio")]
        Maio = 5,

        [Description("Junho")]
        Junho = 6,

        [Description("Julho")]
        Julho = 7,

        [Description("Agosto")]
        Agosto = 8,

        [Description("Setembro")]
        Setembro = 9,

        [Description("Outubro")]
        Outubro = 10,

        [Description("Novembro")]
        Novembro = 11,

        [Description("Dezembro")]
        Dezembro = 12,
    }

    private eMes _numeroMes;
    private int _ano;

    public eMes NumeroMes
    {
        get => _numeroMes;
        set
        {
            _numeroMes = value;
            AtualizaPeriodo();
        }
    }

    public int Ano
    {
        get => _ano;
        set
        {
            if (value is < 1 or > 2500)
            {
                throw new ArgumentException("Ano inválido");
            }

            _ano = value;
            AtualizaPeriodo();
        }
    }

    public Mes(eMes numeroMes, int ano)
    {
        // NumeroMes is set first while _ano is still 0, so AtualizaPeriodo returns early; the Ano
        // assignment then builds the range.
        NumeroMes = numeroMes;
        Ano = ano;
    }

    public Mes(int numeroMes, int ano)
    {
        // Only this constructor checks the month; elsewhere a value outside 1..12 reaches the
        // DateTime constructor in AtualizaPeriodo, which throws.
        if (numeroMes is < 1 or > 12)
        {
            throw new ArgumentException("Mês inválido");
        }

        NumeroMes = (eMes)numeroMes;
        Ano = ano;
    }

    public Mes(int numeroMes, int ano, Periodo periodoPermitido)
    {
        NumeroMes = (eMes)numeroMes;
        Ano = ano;
        // Takes the later start and the earlier end; e.g. March 2024 with 2024-03-10..2024-12-31
        // becomes 2024-03-10..2024-03-31.
        SetPeriodo(periodoPermitido.Inicial < Inicial ? Inicial : periodoPermitido.Inicial,
                   periodoPermitido.Final > Final ? Final : periodoPermitido.Final);
    }

    public override int PeriodosPorAno => 12;

    public new int CompareTo(Mes? other)
    {
        // Orders by year, then month; when other is null every lifted comparison is false, so the
        // result is 0.
        if (Ano > other?.Ano)
        {
            return 1;
        }

        if (Ano < other?.Ano)
        {
            return -1;
        }

        if (NumeroMes > other?.NumeroMes)
        {
            return 1;
        }

        if (NumeroMes < other?.NumeroMes)
        {
            return -1;
        }

        return 0;
    }

    public new int CompareTo(object? obj)
    {
        // A non-Mes argument makes the cast throw InvalidCastException.
        return CompareTo((Mes?)obj);
    }

    private void AtualizaPeriodo()
    {
        // Skips the rebuild while Ano is still unset during construction.
        if (Ano < 1)
        {
            return;
        }

        var inicial = new DateTime(Ano, (int)NumeroMes, 1).ToDateOnly();
        // One month after the first day, minus one day, is the last day, e.g. February 2024 gives
        // 2024-02-29.
        var final = inicial.AddMonths(1).AddDays(-1);
        SetPeriodo(inicial, final);
    }

    public override string ToString()
    {
        return $"{NumeroMes.GetDescription()}/{Ano}";
    }

    public string ToLongString()
    {
        return $"{NumeroMes.GetDescription()} de {Ano}";
    }

    public override string ToShortString()
    {
        var mes = GetShortDescription(NumeroMes);

        var str = Ano.ToString();

        // Keeps the year from its third character on, so March 2024 gives Mar-24.
        var ano = str[2..];
        return mes + "-" + ano;
    }

    public static string GetShortDescription(eMes mes)
    {
        var mesesAbreviados = new Dictionary<eMes, string>
                              {
                                  [eMes.Janeiro] = "Jan",
                                  [eMes.Fevereiro] = "Fev",
                                  [eMes.Marco] = "Mar",
                                  [eMes.Abril] = "Abr",
                                  [eMes.Maio] = "Mai",
                                  [eMes.Junho] = "Jun",
                                  [eMes.Julho] = "Jul",
                                  [eMes.Agosto] = "Ago",
                                  [eMes.Setembro] = "Set",
                                  [eMes.Outubro] = "Out",
                                  [eMes.Novembro] = "Nov",
                                  [eMes.Dezembro] = "Dez",
                              };

        // An eMes value outside the twelve keys throws KeyNotFoundException.
        var retorno = mesesAbreviados[mes];
        return retorno;
    }

    public override bool Equals(object? obj)
    {
        if (obj is not Mes other)
        {
            return false;
        }

        return NumeroMes == other.NumeroMes && Ano == other.Ano;
    }

    public bool Equals(Mes? other)
    {
        if (other is not { } other1)
        {
            return false;
        }

        return NumeroMes == other1.NumeroMes && Ano == other1.Ano;
    }

    public override int GetHashCode()
    {
        return HashCode.Combine(NumeroMes, Ano);
    }

    public Mes GetMesAnterior()
    {
        // The day before the first of this month falls in the previous month, so this also works
        // when Inicial was narrowed; e.g. January 2024 gives December 2023.
        var data = Inicial.PrimeiroDiaDoMes().AddDays(-1);
        return new(data.Month, data.Year);
    }

    public static IEnumerable<Mes> GetMeses(
        Periodo? periodo)
    {
        // This is not an iterator, so the null check runs at the call.
        if (periodo is null)
        {
            throw new ArgumentNullException(nameof(periodo));
        }

        return periodo.Inicial.RangeMeses(periodo.Final);
    }

    public static Mes GetMes(DateOnly data)
    {
        return new((eMes)data.Month, data.Year);
    }

    public static Mes GetMes(DateOnly data, Periodo periodoPermitido)
    {
        var retorno = new Mes((eMes)data.Month, data.Year);
        // Applies the same narrowing as the three-argument constructor, written straight into
        // Inicial and Final.
        retorno.Inicial = (periodoPermitido.Inicial < retorno.Inicial) ? retorno.Inicial : periodoPermitido.Inicial;
        retorno.Final = (periodoPermitido.Final > retorno.Final) ? retorno.Final : periodoPermitido.Final;
        return retorno;
    }

    public override PeriodoCalendario GetPeriodoAnoAnterior()
    {
        // For Ano 1 this throws, because the setter rejects 0.
        return new Mes(NumeroMes, Ano - 1);
    }

    public override int MaximoDias => 31;

    public override DateOnly GetUltimoDiaPossivelPeriodo(DateOnly data)
    {
        return data.UltimoDiaDoMes();
    }

    public override PeriodoCalendario GetPeriodoFromData(DateOnly data)
    {
        return GetMes(data);
    }

    public override PeriodoCalendario GetPeriodoFromData(DateOnly data, Periodo periodoPermitido)
    {
        return GetMes(data, periodoPermitido);
    }
}
