using Cyreren.Helpers.Datas;

namespace Cyreren.Helpers.Extensions;

/// <summary>
/// Date helpers on DateOnly (and DateTime.ToDateOnly). Weeks start on Monday; "dias úteis" are
/// Monday to Friday, holidays not considered.
/// </summary>
public static class DateOnlyExtensions
{
    public static DateOnly ToDateOnly(this DateTime data)
    {
        return DateOnly.FromDateTime(data);
    }

    /// <summary>
    /// Days from dataInicial to dataFinal, counting both ends: the same day gives 1.
    /// </summary>
    public static int DiasAte(this DateOnly dataInicial, DateOnly dataFinal)
    {
        return dataFinal.DayNumber - dataInicial.DayNumber + 1;
    }

    public static int DiasUteisAte(this DateOnly dataInicial, DateOnly dataFinal)
    {
        return dataInicial.RangeDiasUteis(dataFinal).Count();
    }

    public static TimeSpan Subtract(this DateOnly data, DateOnly outra)
    {
        return TimeSpan.FromDays(data.DayNumber - outra.DayNumber);
    }

    /// <summary>
    /// Every day from dataInicial to dataFinal, both included; nothing when the start is later.
    /// </summary>
    public static IEnumerable<DateOnly> RangeDias(this DateOnly dataInicial, DateOnly dataFinal)
    {
        for (DateOnly data = dataInicial; data <= dataFinal; data = data.AddDays(1))
            yield return data;
    }

    public static IEnumerable<DateOnly> RangeDiasUteis(this DateOnly dataInicial, DateOnly dataFinal)
    {
        return dataInicial.RangeDias(dataFinal).Where(EhDiaDeSemana);
    }

    /// <summary>
    /// The months touched by the range, in order; the first and last are clipped to it, as
    /// GetAnos, GetSemestres and GetTrimestres clip their edge periods.
    /// </summary>
    public static IEnumerable<Mes> RangeMeses(this DateOnly dataInicial, DateOnly dataFinal)
    {
        var periodo = new Periodo(dataInicial, dataFinal);

        for (DateOnly mes = dataInicial.PrimeiroDiaDoMes(); mes <= dataFinal; mes = mes.AddMonths(1))
            yield return new Mes(mes.Month, mes.Year, periodo);
    }

    public static bool EhDiaDeSemana(this DateOnly data)
    {
        return data.DayOfWeek != DayOfWeek.Saturday && data.DayOfWeek != DayOfWeek.Sunday;
    }

    public static DateOnly PrimeiroDiaDaSemana(this DateOnly data)
    {
        // Days since Monday: Sunday belongs to the week that started the Monday before.
        int diff = (7 + (data.DayOfWeek - DayOfWeek.Monday)) % 7;
        return data.AddDays(-diff);
    }

    public static DateOnly PrimeiroDiaDoMes(this DateOnly data)
    {
        return new DateOnly(data.Year, data.Month, 1);
    }

    public static DateOnly UltimoDiaDoMes(this DateOnly data)
    {
        return new DateOnly(data.Year, data.Month, DateTime.DaysInMonth(data.Year, data.Month));
    }

    public static DateOnly PrimeiroDiaDoAno(this DateOnly data)
    {
        return new DateOnly(data.Year, 1, 1);
    }

    public static DateOnly UltimoDiaDoAno(this DateOnly data)
    {
        return new DateOnly(data.Year, 12, 31);
    }

    /// <summary>
    /// "Hoje", "Ontem", "N dias" (with "Há " when asked) for past dates; other dates as short date.
    /// </summary>
    public static string GetDescricaoDia(this DateOnly data, bool incluirPrefixo = false)
    {
        var hoje = DateOnly.FromDateTime(DateTime.Today);
        if (data == hoje) return "Hoje";
        if (data == hoje.AddDays(-1)) return "Ontem";

        if (data < hoje)
            return $"{(incluirPrefixo ? "Há " : "")}{hoje.DayNumber - data.DayNumber:N0} dias";

        return data.ToShortDateString();
    }

    public static string GetNomeDiaDaSemana(this DateOnly data)
    {
        return data.DayOfWeek switch
        {
            DayOfWeek.Monday => "Segunda-feira",
            DayOfWeek.Tuesday => "Terça-feira",
            DayOfWeek.Wednesday => "Quarta-feira",
            DayOfWeek.Thursday => "Quinta-feira",
            DayOfWeek.Friday => "Sexta-feira",
            DayOfWeek.Saturday => "Sábado",
            _ => "Domingo",
        };
    }

    public static string GetNomeDiaDaSemanaAbreviado(this DateOnly data)
    {
        return data.GetNomeDiaDaSemana()[..3];
    }

    /// <summary>
    /// d/M without zero padding; MinValue gives an empty string.
    /// </summary>
    public static string ConverteParaStringSemAno(this DateOnly data)
    {
        return data == DateOnly.MinValue ? "" : $"{data.Day}/{data.Month}";
    }

    /// <summary>
    /// d/M/yyyy without zero padding; MinValue gives an empty string.
    /// </summary>
    public static string ConverteParaString(this DateOnly data)
    {
        return data == DateOnly.MinValue ? "" : $"{data.Day}/{data.Month}/{data.Year}";
    }
}
