/*
 * Confirms a created schedule by showing its time and the data file's name. The constructor makes
 * the window its own DataContext so the XAML binds directly to Horario and ArquivoDeDados. The
 * window is closed by its OK button.
 */
using System;
using System.ComponentModel;
using System.Windows;

namespace Cyreren.Integrador.Views
{
    /// <summary>
    /// Interaction logic for frmAgendamentoSucesso.xaml
    /// </summary>
    public partial class frmAgendamentoSucesso : Window, INotifyPropertyChanged
    {
        #region Properties

        private string _horario;
        private string _arquivoDeDados;

        public string Horario
        {
            get => _horario;
            set
            {
                if (string.Equals(_horario, value, StringComparison.Ordinal))
                    return;

                _horario = value;

                this.OnPropertyChanged(nameof(Horario));
            }
        }

        public string ArquivoDeDados
        {
            get => _arquivoDeDados;
            set
            {
                if (string.Equals(_arquivoDeDados, value, StringComparison.Ordinal))
                    return;

                _arquivoDeDados = value;

                this.OnPropertyChanged(nameof(ArquivoDeDados));
            }
        }

        #endregion

        #region Metodos

        public frmAgendamentoSucesso(DateTime horario, string arquivo)
        {
            InitializeComponent();
            // Set before the properties are assigned, so the bindings pick up the values through
            // the change notifications.
            this.DataContext = this;
            // ToShortTimeString formats with the current culture, so the text shown follows the
            // machine's settings.
            this.Horario = horario.ToShortTimeString();
            this.ArquivoDeDados = arquivo;
        }

        #endregion

        #region Eventos

        private void BtnOK_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }

        #endregion

        #region INotifyPropertyChanged

        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion
    }
}
