/*
 * Represents a date range whose changes raise PeriodoAlterado. The Inicial and Final setters
 * notify only when the value really changes and a handler is attached. They store the new value
 * before raising the event, so handlers read the updated date. SetPeriodo updates both ends and
 * raises a single event, while the constructors and direct writes to the public fields _inicial
 * and _final change values without any notification.
 */
using System;

namespace Cyreren.Integrador.Model
{
    public class Periodo
    {
        public DateTime _inicial, _final;

        public DateTime Inicial
        {
            get { return  _inicial; }
            set
            {
                if (_inicial != value)
                {
                    if (this.PeriodoAlterado != null)
                    {
                        _inicial = value;
                        this.PeriodoAlterado(this, new EventArgs());
                    }
                }
                _inicial = value;
            }
        }
        
        public DateTime Final
        {
            get { return _final; }
            set
            {
                if (_final != value)
                {
                    if (this.PeriodoAlterado != null)
                    {
                        _final = value;
                        this.PeriodoAlterado(this, new EventArgs());
                    }
                }
                _final = value;
            }
        }

        public override string ToString()
        {
            // Both ends use the current culture's short date format.
            return $"{Inicial.ToShortDateString()} à {Final.ToShortDateString()}";
        }

        public event EventHandler PeriodoAlterado;

        public Periodo()
        {
        }

        public Periodo(DateTime inicial, DateTime final)
        {
            _inicial = inicial;
            _final = final;
        }

        public void SetPeriodo(DateTime periodoInicial, DateTime periodoFinal)
        {
            // Changing both dates here raises one event, whereas setting Inicial and Final
            // separately can raise two.
            if (_inicial != periodoInicial || _final != periodoFinal)
            {
                _inicial = periodoInicial;
                _final = periodoFinal;
                PeriodoAlterado?.Invoke(this, new EventArgs());
            }
        }

        public void SetPeriodo(Periodo periodo)
        {
            SetPeriodo(periodo.Inicial, periodo.Final);
        }

        public override bool Equals(object? obj)
        {
            if (obj == null)
            {
                return this == null;
            }

            var objPeriodo = obj as Periodo;

            // Two periods are equal when both dates match; subscribers to PeriodoAlterado are not
            // compared.
            return objPeriodo != null && objPeriodo.Inicial == this.Inicial && objPeriodo.Final == this.Final;
        }

        public override int GetHashCode()
        {
            // Each date is mixed in twice, once through its field and once through its property,
            // and both read the same value. Equal periods therefore hash alike.
            int hashCode = -1567642014;
            hashCode = hashCode * -1521134295 + _inicial.GetHashCode();
            hashCode = hashCode * -1521134295 + Inicial.GetHashCode();
            hashCode = hashCode * -1521134295 + _final.GetHashCode();
            hashCode = hashCode * -1521134295 + Final.GetHashCode();
            return hashCode;
        }

        public Periodo Clone()
        {
            // The copy has the same dates but none of the PeriodoAlterado subscribers.
            return new Periodo(Inicial, Final);
        }
    }
}
