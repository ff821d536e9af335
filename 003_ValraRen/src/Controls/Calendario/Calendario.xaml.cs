/*
 * Calendario exposes two bindable collections for its XAML: a fixed set of day cells and the
 * weekday header labels. The constructor fills Dias before InitializeComponent, so bindings see
 * all 31 entries on first load. Both setters raise PropertyChanged only when a different instance
 * is assigned.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows.Controls;
using System.Linq;

namespace ValraRen.Controls.Calendario
{
    /// <summary>
    /// Interação lógica para Calendario.xam
    /// </summary>
    public partial class Calendario : UserControl, INotifyPropertyChanged
    {
        private List<DiaCalendario> _dias = new();
        public List<DiaCalendario> Dias
        {
            get => _dias;
            set
            {
                // Lists are compared by reference, so assigning a new list with equal contents
                // still notifies.
                if(Equals(_dias, value))
                    return;

                _dias = value;
                OnPropertyChanged(nameof(Dias));
            }
        }

        /// <summary>
        /// Seven header labels, first "Seg" and last "Dom". Replacing the array notifies, but
        /// changing one of its elements does not.
        /// </summary>
        private string[] _diasSemana = { "Seg", "Ter", "Qua", "Qui", "Sex", "Sáb", "Dom" };
        public string[] DiasSemana
        {
            get => _diasSemana;
            set
            {
                if(Equals(_diasSemana, value))
                    return;

                _diasSemana = value;
                OnPropertyChanged(nameof(DiasSemana));
            }
        }

        public event PropertyChangedEventHandler? PropertyChanged;

        public Calendario()
        {
            Dias = GetDias();
            InitializeComponent();
        }

        /// <summary>
        /// Always yields 31 cells numbered 1 through 31, whatever the month.
        /// </summary>
        private List<DiaCalendario> GetDias()
        {
            return Enumerable.
                Range(1, 31).
                    Select(i => new DiaCalendario { NumeroDia = i }).
                        ToList();
        }

        protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }

    public class DiaCalendario
    {
        public required int NumeroDia { get; init; }
    }
}
