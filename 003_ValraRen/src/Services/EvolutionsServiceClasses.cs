/*
 * Plain data holders for period results: ValorPeriodoItem pairs a calendar period with a value,
 * and EvolucaoItemComAno adds the previous period and the same period a year earlier, each with
 * its value and an evolution figure.
 */
using Cyreren.Helpers.Datas;

namespace ValraRen.Services
{
    public class EvolucaoItemComAno
    {
        /// <summary>
        /// Only assigns the arguments; the evolution figures are stored as given, not computed from
        /// the values.
        /// </summary>
        public EvolucaoItemComAno(PeriodoCalendario periodo, object valor, PeriodoCalendario periodoAnterior, object valorAnterior, float evolucao, PeriodoCalendario periodoAnoAnterior, object valorAnoAnterior, float evolucaoAnoAnterior)
        {
            Periodo = periodo;
            Valor = valor;
            PeriodoAnterior = periodoAnterior;
            ValorAnterior = valorAnterior;
            Evolucao = evolucao;
            PeriodoAnoAnterior = periodoAnoAnterior;
            ValorAnoAnterior = valorAnoAnterior;
            EvolucaoAnoAnterior = evolucaoAnoAnterior;
        }

        public PeriodoCalendario Periodo { get; set; }
        public object Valor { get; set; }
        public PeriodoCalendario PeriodoAnterior { get; set; }
        public object ValorAnterior { get; set; }
        public float Evolucao { get; set; }
        public PeriodoCalendario PeriodoAnoAnterior { get; set; }
        public object ValorAnoAnterior { get; set; }
        public float EvolucaoAnoAnterior { get; set; }
    }

    public class ValorPeriodoItem
    {
        public PeriodoCalendario Periodo { get; set; }
        /// <summary>
        /// The value is typed object, so callers choose its type and must cast when reading it.
        /// </summary>
        public object Valor { get; set; }

        public ValorPeriodoItem(PeriodoCalendario periodo, object valor)
        {
            Periodo = periodo;
            Valor = valor;
        }
    }
}
