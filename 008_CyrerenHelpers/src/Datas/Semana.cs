using System;
using System.Collections.Generic;
using Cyreren.Helpers.Extensions;

namespace Cyreren.Helpers.Datas
{
    /// <summary>
    /// Um período que compreende o intervalo de uma semana.
    /// </summary>
    public class Semana : PeriodoCalendario, IComparable<Semana>, IComparable
    {
        /// <summary>
        /// Goes through the property setters, so PeriodoAlterado fires for handlers added before
        /// construction only; none exist yet.
        /// </summary>
        public Semana(DateOnly inicial, DateOnly final)
        {
            Inicial = inicial;
            Final = final;
        }
        /// <summary>
        /// Retorna todas as semanas existentes dentro de um intervalo
        /// </summary>
        /// <param name="dataInicial">DataInicial</param>
        /// <param name="dataFinal">DataFinal</param>
        public static IEnumerable<Semana> GetSemanas(DateOnly dataInicial, DateOnly dataFinal)
        {
            if (dataInicial == DateOnly.MinValue)
            {
                throw new ArgumentNullException(nameof(dataInicial));
            }

            if (dataFinal == DateOnly.MinValue)
            {
                throw new ArgumentNullException(nameof(dataFinal));
            }

            IEnumerable<DateOnly> dias = dataInicial.RangeDias(dataFinal);
            DateOnly comecoSemana = dataInicial;

            foreach (var dia in dias)
            {
                if (dia.DayOfWeek == DayOfWeek.Monday)
                    comecoSemana = dia;

                // Checking dataFinal here closes a trailing week that has no Sunday.
                if (dia.DayOfWeek == DayOfWeek.Sunday || dia == dataFinal)
                {
                    yield return new Semana(comecoSemana, dia);
                }
            }
        }

        /// <summary>
        /// Clamps the week containing data to periodoPermitido; if data lies outside it, start can
        /// end up after the end.
        /// </summary>
        public static Semana GetSemana(DateOnly data, Periodo periodoPermitido)
        {
            if (data == DateOnly.MinValue)
            {
                throw new ArgumentNullException(nameof(data));
            }

            DateOnly comecoSemana = data.PrimeiroDiaDaSemana();
            // The week spans seven days from its first day.
            DateOnly fimSemana = comecoSemana.AddDays(6);

            // Caso a semana se estende para fora do período atual, trunca  a semana
            var inicioPeriodo = periodoPermitido.Inicial > comecoSemana
                                    ? periodoPermitido.Inicial
                                    : comecoSemana;
            var fimPeriodo = periodoPermitido.Final < fimSemana
                                    ? periodoPermitido.Final
                                    : fimSemana;

            return new Semana(inicioPeriodo, fimPeriodo);
        }

        public static Semana GetSemana(DateOnly data)
        {
            if (data == DateOnly.MinValue)
            {
                throw new ArgumentNullException(nameof(data));
            }

            DateOnly comecoSemana = data.PrimeiroDiaDaSemana();
            DateOnly fimSemana = comecoSemana.AddDays(6);

            return new Semana(comecoSemana, fimSemana);
        }

        /// <summary>
        /// Same ordering as Periodo.CompareTo, but a null other throws ArgumentNullException.
        /// </summary>
        public int CompareTo(Semana other)
        {
            if (other == null)
            {
                throw new ArgumentNullException(nameof(other));
            }

            if (Inicial > other.Inicial)
            {
                return 1;
            }

            // If the first is the smaller date
            if (Inicial < other.Inicial)
            {
                return -1;
            }

            // If the first is the greater date	
            if (Final > other.Final)
            {
                return 1;
            }

            // If the first is the smaller date
            if (Final < other.Final)
            {
                return -1;
            }

            // Dates are equal
            return 0;
        }

        /// <summary>
        /// Compara a instância atual com outra instância e indica se a ordem
        /// da mesma está antes, depois no mesmo posicionamento que a instância atual.
        /// </summary>
        /// <param name="obj">Outro objeto a ser comparado.</param>
        public int CompareTo(object obj)
        {
            if (obj == null)
            {
                throw new ArgumentNullException(nameof(obj));
            }

            if (obj is Semana s)
            {
                return CompareTo(s);
            }

            // Non-week periods fall back to the base comparison.
            if (obj is Periodo p)
            {
                return base.CompareTo(p);
            }

            throw new ArgumentException("obj");
        }

        public override string ToString()
        {
            return DateTimeHelpers.GetRangeString(Inicial, Final);
        }

        /// <summary>
        /// Retorna um int com a quantidade de Dias por Período.
        /// </summary>
        public override int MaximoDias => 7;
        public override int PeriodosPorAno => 53;

        /// <summary>
        /// DayOfWeek counts Sunday as 0, so 7 minus the value reaches the coming Sunday; e.g.
        /// Wednesday (3) adds 4 days.
        /// </summary>
        public override DateOnly GetUltimoDiaPossivelPeriodo(DateOnly data)
        {
            if (data.DayOfWeek != DayOfWeek.Sunday)
                return data.AddDays(7 - (int)data.DayOfWeek);
            else
                return data;
        }

        public override PeriodoCalendario GetPeriodoFromData(DateOnly data)
        {
            return GetSemana(data);
        }

        public override PeriodoCalendario GetPeriodoFromData(DateOnly data, Periodo periodoPermitido)
        {
            return GetSemana(data, periodoPermitido);
        }

        public override PeriodoCalendario GetPeriodoAnoAnterior()
        {
            // Shifts both ends by a year without realigning to weekdays, so the result can start
            // on a day other than Monday.
            return new Semana(Inicial.AddYears(-1), Final.AddYears(-1));
        }
    }
}
