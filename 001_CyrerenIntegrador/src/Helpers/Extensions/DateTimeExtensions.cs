using System;
using System.Collections.Generic;

namespace Cyreren.Integrador.Helpers.Extensions
{
    public static class DateTimeExtensions
    {
        /// <summary>
        /// Indica se data recebida é ontem 
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        public static bool EhOntem(this DateTime data)
        {
            return data.Date == DateTime.Today.AddDays(-1);
        }

        /// <summary>
        /// Indica se data recebida é hoje
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        public static bool EhHoje(this DateTime data)
        {
            return data.Date == DateTime.Today;
        }

        /// <summary>
        /// Retorna descrição relativa da data e hora UTC em relação ao data e hora atual.
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static string GetEllapsedFromUTCTimeDescription(this DateTime value)
        {
            // ToLocalTime treats an Unspecified Kind as UTC; a Local value is returned unchanged.
            return GetEllapsedTimeDescription(value.ToLocalTime());
        }

        /// <summary>
        /// Retorna descrição relativa da data e hora em relação ao data e hora atual.
        /// </summary>
        /// <param name="value"></param>
        /// <returns></returns>
        public static string GetEllapsedTimeDescription(this DateTime value)
        {
            DateTime now = DateTime.Now;
            // Exact equality is rare, so "now" usually comes from the zero-seconds check below.
            if (value.Equals(now)) return "Agora";

            TimeSpan ts = now.Subtract(value);
            // Over 1200 days is shown in years with one decimal, e.g. 1500 days is "Há 4.1 anos".
            // From 91 days it is shown in whole 30-day months, so 100 days gives 3.
            if (ts.Days > 1200)
                return string.Format("Há {0:N1} anos", Convert.ToDouble(ts.Days) / 365.0);

            if (ts.Days > 90)
                return string.Format("Há {0:N0} meses", ts.Days / 30);

            if (ts.Days >= 2)
                return string.Format("Há {0:N0} dias", ts.Days);

            // Under 2 days is shown in whole hours, e.g. 1 day 5 hours gives "Há 29 horas", and
            // under 1 hour in whole minutes.
            if (ts.TotalHours >= 1)
                return string.Format("Há {0:N0} hora{1}", (int)ts.TotalHours, (int)ts.TotalHours == 1 ? "" : "s");

            if (ts.TotalMinutes >= 1)
                return string.Format("Há {0:N0} minuto{1}", ts.Minutes, ts.Minutes == 1 ? "" : "s");

            if (ts.Seconds > 0)
                return string.Format("Há {0:N0} segundo{1}", ts.Seconds, ts.Seconds == 1 ? "" : "s");

            // Any span under one second, including a future one under a second away, is reported
            // as "Agora".
            if (ts.TotalSeconds > -1)
                return "Agora";

            // Future values have a negative span, so each unit is negated before it is shown.
            if (ts.Days <= -2)
                return string.Format("Em {0:N0} dias", -ts.Days);

            if (ts.TotalHours <= -1)
                return string.Format("Em {0:N0} hora{1}", (int)-ts.TotalHours, (int)-ts.TotalHours == 1 ? "" : "s");

            if (ts.TotalMinutes <= -1)
                return string.Format("Em {0:N0} minuto{1}", -ts.Minutes, -ts.Minutes == 1 ? "" : "s");

            if (ts.Seconds < 0)
                return string.Format("Em {0:N0} segundo{1}", -ts.Seconds, -ts.Seconds == 1 ? "" : "s");

            return value.ToString();
        }

        /// <summary>
        /// Retorna uma descrição para o dia de hoje
        /// </summary>
        /// <param name="data"></param>
        /// <param name="incluirPrefixo"></param>
        /// <returns></returns>
        public static string GetDescricaoDia(this DateTime data, bool incluirPrefixo = false)
        {
            if (data.EhHoje()) return "Hoje";
            if (data.EhOntem()) return "Ontem";

            // Future dates other than today are shown as the short date.
            if (data < DateTime.Today)
            {
                var dias = DateTime.Today.Subtract(data).Days;
                return $"{(incluirPrefixo ? "Há " : "")}{dias:N0} dias";
            }

            return data.ToShortDateString();
        }

        /// <summary>
        /// Retorna uma representação em string da data inserida no formato dd/MM/yyyy
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        public static string ConverteParaString(this DateTime data)
        {
            // Day and month are not zero-padded, e.g. 5/3/2024. MinValue gives an empty string.
            return data == DateTime.MinValue ? "" : $"{data.Day}/{data.Month}/{data.Year}";
        }

        /// <summary>
        /// Obtém o nome do dia da semana da data recebida
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        public static string GetNomeDiaDaSemana(this DateTime data)
        {
            switch (data.DayOfWeek)
            {
                case DayOfWeek.Monday:
                    return "Segunda-feira";
                case DayOfWeek.Tuesday:
                    return "Terça-feira";
                case DayOfWeek.Wednesday:
                    return "Quarta-feira";
                case DayOfWeek.Thursday:
                    return "Quinta-feira";
                case DayOfWeek.Friday:
                    return "Sexta-feira";
                case DayOfWeek.Saturday:
                    return "Sábado";
                case DayOfWeek.Sunday:
                    return "Domingo";
            }

            throw new Exception("Dia da semana inválido");
        }

        public static DateTime PrimeiroDiaDaSemana(this DateTime dt)
        {
            var start = DayOfWeek.Monday;
            // Days since Monday, e.g. Sunday: (7 + (0 - 1)) % 7 = 6, so Sunday belongs to the week
            // starting the Monday before.
            int diff = (7 + (dt.DayOfWeek - start)) % 7;

            return dt.AddDays(-1 * diff).Date;
        }

        public static DateTime PrimeiroDiaDoMes(this DateTime data)
        {
            return new DateTime(data.Year, data.Month, 1);
        }

        public static IEnumerable<DateTime> RangeDias(this DateTime dataInicial, DateTime dataFinal)
        {
            // Only the start date is truncated to midnight. If dataFinal has a time of day, its
            // own date is still included; a start after the end yields nothing.
            for (DateTime data = DataSemHoras(dataInicial); data <= dataFinal; data = data.AddDays(1))
                yield return data;
        }

        public static IEnumerable<DateTime> RangeDiasUteis(this DateTime dataInicial, DateTime dataFinal)
        {
            for (DateTime data = DataSemHoras(dataInicial); data <= dataFinal; data = data.AddDays(1))
                if(EhDiaDeSemana(data))
                    yield return data;
        }

        public static int DiasAte(this DateTime dataInicial, DateTime dataFinal)
        {
            // Counts both ends, so the same day gives 1. A time-of-day difference below 24h can
            // lower the count by one.
            return dataFinal.Subtract(dataInicial).Days + 1;
        }

        public static int DiasUteisAte(this DateTime dataInicial, DateTime dataFinal)
        {
            int totalDias = 0;
            // Saturdays and Sundays are excluded; holidays are not considered.
            for (DateTime data = DataSemHoras(dataInicial); data <= dataFinal; data = data.AddDays(1))
                if (EhDiaDeSemana(data))
                    totalDias++;

            return totalDias;
        }

        public static bool EhDiaDeSemana(this DateTime data)
        {
            return (data.DayOfWeek != DayOfWeek.Saturday && data.DayOfWeek != DayOfWeek.Sunday);
        }

        public static DateTime DataSemHoras(this DateTime data)
        {
            // Kind is not carried over; the result is Unspecified.
            return new DateTime(data.Year, data.Month, data.Day);
        }
    }
}
