/*
 * Starts the Integrador in one of two modes. Native SQLite setup, the legacy code pages and the
 * daily log are set up first, because both modes need them. With arguments, the process runs
 * ExecucaoAutomatica.ExecutarAsync, shuts down with its exit code and never opens a window.
 * Without arguments, it prepares preferences, clears the temporary folder, checks the license,
 * shows the login dialog and then the main window. The token from a successful login is kept in
 * _token, and OnExit uses it to record the session's end and send telemetry before the log is
 * flushed.
 */
using System;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Markup;
using System.Windows.Threading;
using Cyreren.Core.Licenciamento;
using Cyreren.Integrador.Services;
using Cyreren.Integrador.Views;
using Serilog;

namespace Cyreren.Integrador
{
    /// <summary>
    /// Start of the Integrador. With arguments it runs one import or deletion without windows
    /// (ExecucaoAutomatica, as Windows Task Scheduler calls it); without them it opens the
    /// administrator login and then the main window.
    /// </summary>
    public partial class App : Application
    {
        /// <summary>
        /// Set only after a successful login; a non-null value is what makes OnExit record and send
        /// telemetry.
        /// </summary>
        private string _token;

        protected override async void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);
            SQLiteWrapper.SQLiteNativo.Configura();

            // ExcelDataReader needs the legacy code pages (windows-1252) to read .xls files.
            Encoding.RegisterProvider(CodePagesEncodingProvider.Instance);

            // Configured before the argument check so both modes write to the daily file;
            // ExecutarAsync may reconfigure it when an -arquivo-log is given.
            ExecucaoAutomatica.ConfiguraLog();

            if (e.Args.Length > 0)
            {
                // The exit code is 0 on success, 1 when the run fails and 2 when the arguments are
                // invalid; returning here keeps every window closed.
                Shutdown(await ExecucaoAutomatica.ExecutarAsync(e.Args));
                return;
            }

            // Dates and money on screen in the program's language.
            FrameworkElement.LanguageProperty.OverrideMetadata(typeof(FrameworkElement),
                new FrameworkPropertyMetadata(XmlLanguage.GetLanguage("pt-BR")));
            // Hooked only in windowed mode, after the automatic run has already returned.
            DispatcherUnhandledException += App_DispatcherUnhandledException;

            await IniciaTelasAsync();
        }

        private async Task IniciaTelasAsync()
        {
            try
            {
                ExecucaoAutomatica.PreparaPreferencias();
                PastaTemporariaService.LimpaPastaTemporaria();

                var licenca = await Licenca.GetLicencaAsync(eSistema.Integrador);
                // A missing or blocked license ends the process with code 1 before any login is
                // shown.
                if (licenca == null || licenca.StatusLicenca == eStatusLicenca.LicencaBloqueada)
                {
                    Log.Warning("[Início]: Licença {Status}", licenca == null ? "não encontrada" : "bloqueada");
                    MessageBox.Show(licenca == null
                            ? "Não foi encontrada uma licença de uso do Cyreren neste computador.\n\nAtive sua licença no Cyreren Análises ou no Valra Ren e abra o Integrador novamente."
                            : "Sua licença de uso do Cyreren não está habilitada.\n\nEntre em contato conosco para regularizá-la.",
                        "Licença de uso", MessageBoxButton.OK, MessageBoxImage.Warning);
                    Shutdown(1);
                    return;
                }

                // The login window sets no DialogResult: a successful login leaves its token set.
                var autenticacao = new frmAutenticacao(licenca);
                autenticacao.ShowDialog();
                // Closing the login without authenticating leaves Token empty, and the application
                // exits with code 0.
                if (string.IsNullOrEmpty(autenticacao.Token))
                {
                    Shutdown(0);
                    return;
                }

                _token = autenticacao.Token;
                TelemetriaStorage.RegistrarInicio();

                var principal = new frmPrincipal(licenca, autenticacao.Usuario, autenticacao.Cliente, autenticacao.Token);
                MainWindow = principal;
                // From here on, closing the main window ends the application.
                ShutdownMode = ShutdownMode.OnMainWindowClose;
                principal.Show();
            }
            catch (Exception ex)
            {
                // A failure anywhere in preparation, the license check or window creation ends the
                // process with code 1.
                Log.Error(ex, "[Início]: Erro");
                MessageBox.Show($"Desculpe, não foi possível abrir o Cyreren Integrador.\n\nDetalhes: {ex.Message}",
                    "Erro ao abrir", MessageBoxButton.OK, MessageBoxImage.Error);
                Shutdown(1);
            }
        }

        protected override void OnExit(ExitEventArgs e)
        {
            if (_token != null)
            {
                // Wait gives up after 10 seconds without throwing, so a slow send cannot hold up
                // exit; a failed send surfaces as an exception caught below.
                try
                {
                    TelemetriaStorage.RegistrarEncerramento();
                    // Sent on a worker thread: waiting here on the UI thread's context would block.
                    Task.Run(() => TelemetriaStorage.EnviaTelemetriaAsync(_token)).Wait(TimeSpan.FromSeconds(10));
                }
                catch (Exception ex)
                {
                    Log.Warning(ex, "[Telemetria]: Erro ao enviar");
                }
            }

            Log.Information("[Encerramento]: Cyreren Integrador encerrado");
            // Flushed last so that telemetry warnings and the closing message reach the file.
            Log.CloseAndFlush();
            base.OnExit(e);
        }

        private void App_DispatcherUnhandledException(object sender, DispatcherUnhandledExceptionEventArgs e)
        {
            Log.Error(e.Exception, "[Erro não tratado]");
            MessageBox.Show($"Desculpe, ocorreu um erro inesperado.\n\nDetalhes: {e.Exception.Message}",
                "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            // Marking the exception handled keeps the application running after the message is
            // closed.
            e.Handled = true;
        }
    }
}
