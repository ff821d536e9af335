/*
 * A WPF window that deletes a date range from a SQLite database. On load it reads the sales period
 * from the database, exposes it as the allowed bounds, and presets both chosen dates to the
 * period's last day. The delete button checks the range and asks for confirmation. It then runs
 * the delete off the UI thread while Excluindo is true, records a history entry and closes the
 * window. The window is its own DataContext, so its properties feed the XAML bindings through
 * PropertyChanged.
 */
using System;
using System.Windows;
using System.ComponentModel;
using System.Threading.Tasks;
using Cyreren.Integrador.Model;
using System.Runtime.CompilerServices;
using Cyreren.Integrador.Services;

namespace Cyreren.Integrador.Views
{
    public partial class frmExcluirPeriodo : Window, INotifyPropertyChanged
    {
        private BancoSQLite _bancoDestino;
        private string _caminhoBanco;
        private bool _excluindo;
        private DateTime _dataInicial;
        private DateTime _dataFinal;
        /// <summary>
        /// The allowed bounds are filled in Window_Loaded from the sales period and exposed for
        /// binding.
        /// </summary>
        private DateTime _dataInicialPermitida;
        private DateTime _dataFinalPermitida;

        public event PropertyChangedEventHandler PropertyChanged;

        public bool Excluindo
        {
            get { return _excluindo; }
            // The equality check skips the notification when the value is unchanged, so bindings
            // are not refreshed for nothing.
            set { if (_excluindo == value) return; _excluindo = value; OnPropertyChanged(); }
        }

        public DateTime DataInicial
        {
            get { return _dataInicial; }
            set { if (_dataInicial == value) return; _dataInicial = value; OnPropertyChanged(); }
        }

        public DateTime DataFinal
        {
            get { return _dataFinal; }
            set { if (_dataFinal == value) return; _dataFinal = value; OnPropertyChanged(); }
        }

        public DateTime DataInicialPermitida
        {
            get { return _dataInicialPermitida; }
            set { if (_dataInicialPermitida == value) return; _dataInicialPermitida = value; OnPropertyChanged(); }
        }

        public DateTime DataFinalPermitida
        {
            get { return _dataFinalPermitida; }
            set { if (_dataFinalPermitida == value) return; _dataFinalPermitida = value; OnPropertyChanged(); }
        }

        public frmExcluirPeriodo(BancoSQLite bancoDestino, string caminhoBanco)
        {
            InitializeComponent();

            _bancoDestino = bancoDestino;
            _caminhoBanco = caminhoBanco;

            // Binding against the window itself lets the XAML bind straight to DataInicial,
            // DataFinal, the allowed bounds and Excluindo.
            DataContext = this;
        }

        private async void BtnExcluir_Click(object sender, RoutedEventArgs e)
        {
            if (!ValidaPreenchimentoDatas())
                return;

            if (!Confirmacao())
                return;

            // Set before the delete starts and cleared once it completes, so the UI can reflect
            // the running operation.
            Excluindo = true;

            try
            {
                Serilog.Log.Information("[Exclusão de período]: Iniciando...");
                // Task.Run moves the delete off the UI thread. The await then resumes on the UI
                // thread, so the MessageBox and Close calls below run on that thread.
                await Task.Run(async () =>
                {
                    await _bancoDestino.DeletePeriodoAsync(DataInicial, DataFinal);
                });

                Excluindo = false;

                HistoricoServices.IncluiHistoricoSucesso(_caminhoBanco, "Excluir período", "", false);

                MessageBox.Show(this, "Período excluído com sucesso!", "Período excluído", MessageBoxButton.OK, MessageBoxImage.Information);
                Serilog.Log.Information("[Exclusão de período]: Concluído com sucesso");

                Close();
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Exclusão de período]: Erro");
                HistoricoServices.IncluiHistoricoErroGenerico(_caminhoBanco, "Excluir período", "", false, "");
                // Rethrown after logging and recording the error in history, so the exception
                // still leaves the handler.
                throw;
            }
            finally
            {
                // Runs on both the success and failure paths.
                Serilog.Log.Information("[Exclusão de período]: Concluído");
            }
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            var periodoVendas = _bancoDestino.GetPeriodoVendas();

            DataInicialPermitida = periodoVendas.Inicial;
            DataFinalPermitida = periodoVendas.Final;

            // Both dates start at the period's end. For example, a period from 01/01 to 31/03
            // presets 31/03 to 31/03, a one-day range.
            DataInicial = periodoVendas.Final;
            DataFinal = periodoVendas.Final;
        }

        private bool ValidaPreenchimentoDatas()
        {
            // Equal dates pass, so a single-day range is accepted. Only an end date before the
            // start date is rejected.
            if (DataFinal < DataInicial)
            {
                MessageBox.Show(this, "A data inicial deve ser menor que a data final.", "Período inválido", MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            }
            
            return true;
        }

        /// <summary>
        /// Uses no instance state. Returns true only when the user answers Yes; closing or
        /// answering No returns false.
        /// </summary>
        internal static bool Confirmacao()
        {
            return MessageBox.Show(
                "Ao excluir esse período, serão excluídos também os dados de geolocalização de clientes que realizaram compras nessas datas." +
                "\n\nDeseja continuar?",
                "Excluir período", MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes;
        }

        protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            // The handler is copied to a local so that a subscriber removed between the null check
            // and the call cannot cause a null reference.
            var handler = PropertyChanged;
            if (handler != null)
                handler(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
