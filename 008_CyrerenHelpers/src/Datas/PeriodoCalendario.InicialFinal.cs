/*
 * Base for calendar periods such as half-years and quarters: a date range in Inicial and Final,
 * plus abstract members each period kind fills in to size, find and step back its periods.
 */
using System;

namespace Cyreren.Helpers.Datas
{
    public abstract class PeriodoCalendario
    {
        public DateOnly Inicial { get; set; }
        public DateOnly Final { get; set; }

        public abstract int PeriodosPorAno { get; }
        public abstract int MaximoDias { get; }
        public abstract DateOnly GetUltimoDiaPossivelPeriodo(DateOnly data);
        public abstract PeriodoCalendario GetPeriodoFromData(DateOnly data);
        public abstract PeriodoCalendario GetPeriodoFromData(DateOnly data, Periodo periodoPermitido);
        public abstract PeriodoCalendario GetPeriodoAnoAnterior();
        public abstract string ToShortString();
    }
}
