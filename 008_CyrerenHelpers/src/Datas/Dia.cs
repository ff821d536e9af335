/*
 * Represents a single calendar day as a period whose start and end are the same date, and every
 * lookup builds a new Dia from the given date.
 */
using System;

namespace Cyreren.Helpers.Datas
{
    public class Dia : PeriodoCalendario
    {
        public Dia(DateOnly data)
        {
            SetPeriodo(data, data);
        }

        public override int PeriodosPorAno => 366;
        public override int MaximoDias => 1;

        public override PeriodoCalendario GetPeriodoAnoAnterior()
        {
            // DateOnly.AddYears clamps to month end, so 29 Feb 2024 maps to 28 Feb 2023.
            return new Dia(Inicial.AddYears(-1));
        }

        public override PeriodoCalendario GetPeriodoFromData(DateOnly data)
        {
            return new Dia(data);
        }

        public override PeriodoCalendario GetPeriodoFromData(DateOnly data, Periodo periodoPermitido)
        {
            return new Dia(data);
        }

        public override DateOnly GetUltimoDiaPossivelPeriodo(DateOnly data)
        {
            return data;
        }
    }
}
