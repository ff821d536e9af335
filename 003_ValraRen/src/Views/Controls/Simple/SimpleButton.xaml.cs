/*
 * A Button subclass that adds a text and an image as plain properties and raises PropertyChanged
 * when either one changes, so bindings to them refresh; setting the same value again raises
 * nothing.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows.Controls;
using System.Windows.Media;

namespace ValraRen.Views.Controls.Simple
{
    /// <summary>
    /// Lógica interna para SimpleButton.xaml
    /// </summary>
    public partial class SimpleButton : Button, INotifyPropertyChanged
    {
        private string texto;
        public string Texto
        {
            get => texto;
            set
            {
                // The comparison is ordinal, so a value that differs only in case still counts as
                // a change and notifies.
                if (string.Equals(texto, value, StringComparison.Ordinal))
                    return;

                texto = value;

                OnPropertyChanged();
            }
        }

        private ImageSource imagem;
        public ImageSource Imagem
        {
            get => imagem;
            set
            {
                if (Equals(imagem, value))
                    return;

                imagem = value;

                OnPropertyChanged();
            }
        }

        #region Construtor

        public SimpleButton()
        {
            InitializeComponent();
        }

        #endregion

        #region INotifyPropertyChanged

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// CallerMemberName fills in the calling property's name, so the setters call this with no
        /// argument.
        /// </summary>
        protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion
    }
}
