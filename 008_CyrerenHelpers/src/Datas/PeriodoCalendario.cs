using System;

namespace Cyreren.Helpers.Datas
{
	/// <summary>
	/// Descreve um classe de Período que faz parte do calendário.
	/// Um período calendário é inicializado a partir de uma data e sempre gera
	/// um período dentro da mesma semana ou mês desta data
	/// </summary>
	public abstract class PeriodoCalendario : Periodo
    {
		/// <summary>
		/// Upper bound of periods in a year for this kind, e.g. 366 days or 53 weeks.
		/// </summary>
		public abstract int PeriodosPorAno { get; }
		public abstract int MaximoDias { get; }

		public abstract DateOnly GetUltimoDiaPossivelPeriodo(DateOnly data);

		public abstract PeriodoCalendario GetPeriodoFromData(DateOnly data);
		public abstract PeriodoCalendario GetPeriodoFromData(DateOnly data, Periodo periodoPermitido);

		public abstract PeriodoCalendario GetPeriodoAnoAnterior();

		/// <summary>
		/// True when this period matches the full period computed from its start date, so a
		/// truncated week returns false.
		/// </summary>
		public bool EhPeriodoCompleto()
		{
			PeriodoCalendario temp = GetPeriodoFromData(Inicial);

			return Inicial == temp.Inicial && Final == temp.Final;
		}
	}
}
