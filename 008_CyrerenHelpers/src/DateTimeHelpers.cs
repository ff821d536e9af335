using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;

namespace Cyreren.Helpers;

public static class DateTimeHelpers
{
    public class GetEllapsedTimeDescriptionOptions
    {
        /// <summary>
        /// Counts whole days only: anything within the same day is "Hoje", the day before "Ontem".
        /// </summary>
        public bool NuncaExibirHoras { get; set; }
    }

    /// <summary>
    /// Describes a date range: one date when both ends match, otherwise "start à end", as
    /// Periodo.ToString does.
    /// </summary>
    public static string GetRangeString(DateOnly dataInicial, DateOnly dataFinal)
    {
        return new Periodo(dataInicial, dataFinal).ToString();
    }

    public static string GetNomeMes(int mes)
    {
        return ((Mes.eMes)mes).GetDescription();
    }

    public static string GetNomeMesAbreviado(int mes)
    {
        return Mes.GetShortDescription((Mes.eMes)mes);
    }

    /// <summary>
    /// The one-day period of the date.
    /// </summary>
    public static Periodo ToPeriodo(this DateOnly data)
    {
        return new Periodo(data, data);
    }

    public static string GetEllapsedTimeDescription(DateOnly value, GetEllapsedTimeDescriptionOptions? opcoes = null)
    {
        return GetEllapsedTimeDescription(value.ToDateTime(TimeOnly.MinValue), opcoes);
    }

    /// <summary>
    /// Retorna descrição relativa da data e hora em relação ao data e hora atual (also called as an
    /// extension of DateTime).
    /// </summary>
    public static string GetEllapsedTimeDescription(this DateTime value, GetEllapsedTimeDescriptionOptions? opcoes = null)
    {
        if (opcoes?.NuncaExibirHoras == true)
        {
            int dias = DateTime.Today.Subtract(value.Date).Days;

            if (dias == 0) return "Hoje";
            if (dias == 1) return "Ontem";
            if (dias == -1) return "Amanhã";

            return dias > 0 ? GetDescricaoPassado(dias) : string.Format("Em {0:N0} dias", -dias);
        }

        DateTime now = DateTime.Now;
        if (value.Equals(now)) return "Agora";

        TimeSpan ts = now.Subtract(value);

        if (ts.Days >= 2)
            return GetDescricaoPassado(ts.Days);

        if (ts.TotalHours >= 1)
            return string.Format("Há {0:N0} hora{1}", (int)ts.TotalHours, (int)ts.TotalHours == 1 ? "" : "s");

        if (ts.TotalMinutes >= 1)
            return string.Format("Há {0:N0} minuto{1}", ts.Minutes, ts.Minutes == 1 ? "" : "s");

        if (ts.Seconds > 0)
            return string.Format("Há {0:N0} segundo{1}", ts.Seconds, ts.Seconds == 1 ? "" : "s");

        if (ts.Ticks > -TimeSpan.TicksPerSecond)
            return "Agora";

        if (ts.Days <= -1)
            return string.Format("Em {0:N0} dias", -ts.Days);

        if (ts.Hours <= -1)
            return string.Format("Em {0:N0} horas", -ts.Hours);

        if (ts.Minutes <= -1)
            return string.Format("Em {0:N0} minutos", -ts.Minutes);

        return string.Format("Em {0:N0} segundos", -ts.Seconds);
    }

    private static string GetDescricaoPassado(int dias)
    {
        if (dias > 1200)
            return string.Format("Há {0:N1} anos", dias / 365.0);

        if (dias > 90)
            return string.Format("Há {0:N0} meses", dias / 30);

        return string.Format("Há {0:N0} dias", dias);
    }
}
