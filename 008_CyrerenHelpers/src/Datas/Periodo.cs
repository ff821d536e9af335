using System;
using System.Collections.Generic;
using Cyreren.Helpers.Extensions;

namespace Cyreren.Helpers.Datas
{
	/// <summary>
	/// Um período qualquer, que possui um início e um fim.
	/// </summary>
	public class Periodo : IComparable<Periodo>
	{
		public DateOnly _inicial;
		public DateOnly _final;
		/// <summary>
		/// When a handler exists the field is written before the event fires, so handlers see the
		/// new value; assigning an equal value raises nothing.
		/// </summary>
		public DateOnly Inicial
		{
			get { return _inicial; }
			set
			{
				if (_inicial != value)
				{
					if (PeriodoAlterado != null)
					{
						_inicial = value;
						PeriodoAlterado(this, EventArgs.Empty);
					}
				}
				_inicial = value;
			}
		}

		public DateOnly Final
		{
			get { return _final; }
			set
			{
				if (_final != value)
				{
					if (PeriodoAlterado != null)
					{
						_final = value;
						PeriodoAlterado(this, EventArgs.Empty);
					}
				}
				_final = value;
			}
		}
		public event EventHandler PeriodoAlterado;

		public Periodo()
		{
		}

		/// <summary>
		/// Inicializa uma nova instância da classe Periodo.
		/// </summary>
		/// <param name="inicial">Data inicial do período.</param>
		/// <param name="final">Data final do período.</param>
		public Periodo(DateOnly inicial, DateOnly final)
		{
			_inicial = inicial;
			_final = final;
		}

		/// <summary>
		/// Raises PeriodoAlterado once, after both ends are set, and only if either end changed.
		/// </summary>
		public void SetPeriodo(DateOnly periodoInicial, DateOnly periodoFinal)
		{
			if (_inicial != periodoInicial || _final != periodoFinal)
			{
				_inicial = periodoInicial;
				_final = periodoFinal;
				if (PeriodoAlterado != null)
				{
					PeriodoAlterado(this, EventArgs.Empty);
				}
			}
		}

		public void SetPeriodo(Periodo periodo)
		{
			if (periodo == null)
			{
				throw new ArgumentException("Período inválido", "periodo");
			}

			SetPeriodo(periodo.Inicial, periodo.Final);
		}

		/// <summary>
		/// Two periods are equal when both start and end dates match, whatever their concrete type.
		/// </summary>
		public override bool Equals(object obj)
		{
			if (obj == null)
			{
				return this == null;
			}

			var other = obj as Periodo;

			if (other == null)
			{
				return false;
			}

			return other.Inicial == Inicial && other.Final == Final;
		}

		/// <summary>
		/// Mixes each end twice (field and property hold the same value), so equal periods still
		/// give equal hashes.
		/// </summary>
		public override int GetHashCode()
		{
			var hashCode = -1567642014;
			hashCode = hashCode * -1521134295 + EqualityComparer<DateOnly>.Default.GetHashCode(_inicial);
			hashCode = hashCode * -1521134295 + EqualityComparer<DateOnly>.Default.GetHashCode(Inicial);
			hashCode = hashCode * -1521134295 + EqualityComparer<DateOnly>.Default.GetHashCode(_final);
			hashCode = hashCode * -1521134295 + EqualityComparer<DateOnly>.Default.GetHashCode(Final);
			return hashCode;
		}

		public Periodo Clone()
		{
			return new Periodo(Inicial, Final);
		}

		/// <summary>
		/// Orders by start date, then by end date; a null other throws NullReferenceException.
		/// </summary>
		public int CompareTo(Periodo other)
		{

			// If this is the greater date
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
		/// Both ends are inclusive.
		/// </summary>
		public bool PossuiData(DateOnly data)
		{
			return data >= Inicial && data <= Final;
		}

		public override string ToString()
		{
			// A one-day period prints a single date, otherwise "start à end".
			if (Inicial == Final)
				return Inicial.ToShortDateString();

			return Inicial.ToShortDateString() + " à " + Final.ToShortDateString();
		}

		public virtual string ToShortString ()
		{
			return ToString();
		}

	}
}
