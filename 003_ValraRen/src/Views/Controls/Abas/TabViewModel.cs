/*
 * Holds the display state of one tab (title, selection flag, marker brush, icon and loading flag)
 * and raises PropertyChanged so bound views refresh. Each setter compares the new value with the
 * stored one and returns early when they are equal, so notifications fire only on real changes.
 */
using System.ComponentModel;
using System.Windows.Media;

namespace ValraRen.Views.Controls.Abas
{
    public class TabViewModel : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Starts empty rather than null, so a bound title shows blank text until set.
        /// </summary>
        private string _titulo = string.Empty;
        /// <summary>
        /// Backing field for Selecionada.
        /// </summary>
        private bool _ativa = false;
        private Brush _corMarcador;
        private ImageSource _icone;
        private bool _carregando;

        public string Titulo
        {
            get => _titulo;
            set
            {
                // Ordinal comparison, so "Aba" and "aba" differ and notify, while two nulls count
                // as equal.
                if (string.Equals(_titulo, value, System.StringComparison.Ordinal))
                {
                    return;
                }

                _titulo = value;
                this.NotificarMudanca(nameof(Titulo));
            }
        }

        public bool Selecionada
        {
            get => _ativa;
            set
            {
                if (_ativa == value)
                {
                    return;
                }

                _ativa = value;
                this.NotificarMudanca(nameof(Selecionada));
            }
        }

        public Brush CorMarcador
        {
            get => _corMarcador;
            set
            {
                // Skips notifying when the brush is the same instance or is equal by its own
                // Equals.
                if (Equals(_corMarcador, value))
                {
                    return;
                }

                _corMarcador = value;
                this.NotificarMudanca(nameof(CorMarcador));
            }
        }

        public ImageSource Icone
        {
            get => _icone;
            set
            {
                if (Equals(_icone, value))
                {
                    return;
                }

                _icone = value;
                this.NotificarMudanca(nameof(Icone));
            }
        }

        public bool Carregando
        {
            get => _carregando;
            set
            {
                if (_carregando == value)
                {
                    return;
                }

                _carregando = value;
                this.NotificarMudanca(nameof(Carregando));
            }
        }

        /// <summary>
        /// With no subscribers, the null-conditional call does nothing.
        /// </summary>
        protected void NotificarMudanca(string nomePropriedade)
        {
            this.PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nomePropriedade));
        }
    }
}
