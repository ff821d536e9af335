/*
 * Window that lets the user open the local log folders in Explorer or upload the logs using the
 * session token. The view button builds two "logs" folder paths, one under GetPastaMapas() and one
 * under GetPastaIntegrador(), and opens a separate Explorer window for each folder that exists.
 * The send button needs a token and a confirmation before it awaits the upload. On success it
 * logs, reports and closes the window; on failure it logs the exception, shows its message and
 * leaves the window open.
 */
using ValraRen.Services;
using ValraRen.Storages;
using Serilog;
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Runtime.CompilerServices;
using System.Windows;

namespace ValraRen.Views.Configuracoes
{
    /// <summary>
    /// Interaction logic for EnviarRelatorioErroView.xaml
    /// </summary>
    public partial class EnviarRelatorioErroView : Window, INotifyPropertyChanged
    {
        #region [ Propriedades públicas ]

        /// <summary>
        /// Set to true while the upload is awaited and back to false on both the success path and
        /// the failure path.
        /// </summary>
        public bool Enviando { get; private set; }

        #endregion

        #region [ Construtores ]

        public EnviarRelatorioErroView()
        {
            InitializeComponent();
        }

        #endregion

        #region [ Métodos privados ]

        private void VisualizarLogs_Click(object sender, RoutedEventArgs e)
        {
            // Both paths are built before either is checked, and a missing folder is skipped
            // without a message, so zero, one or two Explorer windows may open.
            string pastaLogBI = Path.Combine(Cyreren.Services.PastasPadrao.GetPastaMapas(), "logs");
            string pastaLogIntegrador = Path.Combine(Cyreren.Services.PastasPadrao.GetPastaIntegrador(), "logs");

            if (Directory.Exists(pastaLogBI))
            {
                Process.Start("explorer.exe", pastaLogBI);
            }
            if (Directory.Exists(pastaLogIntegrador))
            {
                Process.Start("explorer.exe", pastaLogIntegrador);
            }
        }

        private async void EnviarEmail_Click(object sender, RoutedEventArgs e)
        {
            // Without a token the method returns before the confirmation prompt, so nothing is
            // sent and Enviando is never touched.
            if (SessionSettings.Token == null)
            {
                MessageBox.Show("Você precisa estar logado para enviar os relatórios de erro e usabilidade.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            // Answering No leaves the window open with nothing sent.
            if (MessageBox.Show("Deseja enviar os relatórios de erro e usabilidade para a equipe da Cyreren?", "Enviar relatórios", MessageBoxButton.YesNo, MessageBoxImage.Information) == MessageBoxResult.No)
            {
                return;
            }

            try
            {
                Enviando = true;
                // The lines after this await run only if the upload completes without throwing; an
                // exception skips them, including Close, and goes to the catch.
                await LogService.EnviarArquivosLogParaCyreren(SessionSettings.Token);
                Enviando = false;
                Log.Information("[Enviar logs]: Logs enviados");
                MessageBox.Show("Relatórios enviados com sucesso. Em breve, um consultor da Cyreren poderá entrar em contato.", "Sucesso", MessageBoxButton.OK, MessageBoxImage.Information);
                Close();
            }
            catch (Exception ex)
            {
                // Reset here as well, because the reset after the await is skipped when the upload
                // throws.
                Enviando = false;
                Log.Error(ex, "[Enviar logs]: Erro");
                MessageBox.Show("Não foi possível enviar os relatórios: " + ex.Message, "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        #endregion

        #region [ Implementação da INotifyPropertyChanged ]

        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged([CallerMemberName] string propertyName = null) => OnPropertyChanged(new PropertyChangedEventArgs(propertyName));

        protected virtual void OnPropertyChanged(PropertyChangedEventArgs eventArgs) => PropertyChanged?.Invoke(this, eventArgs);


        #endregion

    }
}
