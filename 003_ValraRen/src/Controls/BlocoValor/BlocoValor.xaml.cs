/*
 * WPF user control that shows an icon, title, subtitle and value, and passes a button click to
 * outside handlers through AcaoClick. Icone, Titulo, Subtitulo and PossuiLink are plain properties
 * that raise PropertyChanged only when their value changes. Valor is a dependency property, so it
 * can be a binding target. On Loaded, PossuiLink records whether any AcaoClick handler is
 * attached.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ValraRen.Controls.BlocoValor
{
    /// <summary>
    /// Interação lógica para BlocoValor.xaml
    /// </summary>
    public partial class BlocoValor : UserControl, INotifyPropertyChanged
    {
        private ImageSource? _icone;

        public ImageSource? Icone
        {
            get => _icone;
            set
            {
                // Skipping unchanged values avoids sending redundant notifications to bindings.
                if (Equals(_icone, value))
                {
                    return;
                }
                _icone = value;
                OnPropertyChanged();
            }
        }

        private string _titulo = string.Empty;

        public string Titulo
        {
            get => _titulo;
            set
            {
                // Ordinal comparison is case-sensitive, so changing "a" to "A" still raises a
                // notification.
                if (string.Equals(_titulo, value, StringComparison.Ordinal))
                {
                    return;
                }
                _titulo = value;
                OnPropertyChanged();
            }
        }

        private string _subtitulo = string.Empty;

        public string Subtitulo
        {
            get => _subtitulo;
            set
            {
                if (string.Equals(_subtitulo, value, StringComparison.Ordinal))
                {
                    return;
                }
                _subtitulo = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// The metadata default is an empty string, so Valor reads as "" until it is set or bound.
        /// </summary>
        public static readonly DependencyProperty ValorProperty =
            DependencyProperty.Register(
                nameof(Valor),
                typeof(string),
                typeof(BlocoValor),
                new FrameworkPropertyMetadata(string.Empty));

        public string Valor
        {
            get => (string)GetValue(ValorProperty);
            set => SetValue(ValorProperty, value);
        }

        public event RoutedEventHandler? AcaoClick;

        private bool _possuiLink;

        public bool PossuiLink
        {
            get => _possuiLink;
            // The setter is private, so only the Loaded handler can set this value.
            private set
            {
                if (_possuiLink == value)
                {
                    return;
                }
                _possuiLink = value;
                OnPropertyChanged();
            }
        }

        public event PropertyChangedEventHandler? PropertyChanged;

        public BlocoValor()
        {
            InitializeComponent();
        }

        private void Botao_Click(object sender, RoutedEventArgs e)
        {
            // Handlers receive this control as the sender, not the inner button, along with the
            // button's original event arguments.
            AcaoClick?.Invoke(this, e);
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // This runs once per Loaded event, so handlers added or removed afterwards do not
            // update PossuiLink.
            PossuiLink = AcaoClick is not null && AcaoClick.GetInvocationList().Length > 0;
        }

        /// <summary>
        /// CallerMemberName fills in the caller's name, so the Titulo setter sends "Titulo".
        /// </summary>
        protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
        {
            OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Virtual, so a subclass can intercept every notification.
        /// </summary>
        protected virtual void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
        {
            PropertyChanged?.Invoke(this, eventArgs);
        }
    }
}
