/*
 * SubCategoria is a bindable model for one menu subcategory. Titulo, Icone, Modulos, Cor and
 * AberturaAlterada are fixed at construction through init accessors, while Aberto and Visivel
 * change at runtime. Setting Aberto to a new value stores it, invokes the AberturaAlterada
 * callback with that value, and then raises PropertyChanged. The callback therefore already reads
 * the new state. Visivel starts true and only notifies.
 */
using ValraRen.Views.Controls.MenuModulos;
using System.ComponentModel;
using System.Windows.Media;

namespace ValraRen.Controls.MenuModulos
{
    public class SubCategoria : INotifyPropertyChanged
    {
        private readonly string _titulo;
        public required string Titulo
        {
            get => _titulo;
            init
            {
                if(string.Equals(_titulo, value))
                    return;
                _titulo = value;
                OnPropertyChanged(nameof(Titulo));
            }
        }

        private readonly ImageSource _icone;
        public ImageSource Icone
        {
            get => _icone;
            init
            {
                if(Equals(_icone, value))
                    return;
                _icone = value;
                OnPropertyChanged(nameof(Icone));
            }
        }

        private readonly MenuModuloItem[] _modulos;
        public required MenuModuloItem[] Modulos
        {
            get => _modulos;
            init
            {
                if(Equals(_modulos, value))
                    return;
                _modulos = value;
                OnPropertyChanged(nameof(Modulos));
            }
        }

        private readonly Brush _cor;
        public required Brush Cor
        {
            get => _cor;
            init
            {
                if(Equals(_cor, value))
                    return;

                _cor = value;
                OnPropertyChanged(nameof(Cor));
            }
        }

        private bool _aberto;
        public bool Aberto
        {
            get => _aberto;
            set
            {
                // Assigning the current value returns early, so the callback never fires twice in
                // a row for the same state.
                if(_aberto == value)
                    return;

                // The field is stored before OnAbertoChanged runs, because that method passes the
                // property value, not the setter argument.
                _aberto = value;
                OnAbertoChanged();
                OnPropertyChanged(nameof(Aberto));
            }
        }

        private bool _visivel = true;
        public bool Visivel
        {
            get => _visivel;
            set
            {
                if(_visivel == value)
                    return;

                _visivel = value;
                OnPropertyChanged(nameof(Visivel));
            }
        }

        private readonly Action<bool> _aberturaAlterada;
        /// <summary>
        /// Optional: when left unset, opening or closing raises only PropertyChanged.
        /// </summary>
        public Action<bool> AberturaAlterada
        {
            get => _aberturaAlterada;
            init
            {
                if(Equals(_aberturaAlterada, value))
                    return;
                _aberturaAlterada = value;
                OnPropertyChanged(nameof(AberturaAlterada));
            }
        }

        /// <summary>
        /// Public, so a caller can re-send the current Aberto value to the callback without
        /// changing it.
        /// </summary>
        public void OnAbertoChanged()
        {
            AberturaAlterada?.Invoke(Aberto);
        }

        public event PropertyChangedEventHandler? PropertyChanged;

        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
