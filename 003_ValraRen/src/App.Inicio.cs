using System.IO;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using Autofac;
using Cyreren.Services.Licenciamento;
using Serilog;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.Views;
using ValraRen.Views.Autenticacao;
using ValraRen.Views.Configuracoes;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen
{
    /// <summary>
    /// The start: logging (and -clean-appdata, asked for by Suporte's "reset"), the installed files, the container with the
    /// user's preferences, the theme, the welcome window on the first start, the licence (or the demo),
    /// the sign-in, the database (cloud, local or demo) and then the main window. The program ends
    /// when a step is refused (ShutdownMode is explicit, so the dialogs before the main window do not
    /// end it by closing).
    /// </summary>
    public partial class App
    {
        protected override async void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);
            SQLiteWrapper.SQLiteNativo.Configura();

            LogService.IniciaLog();

            try
            {
                if (e.Args.Contains("-clean-appdata"))
                    LimpaAppData();

                // The files the installer puts in the common folder (the demo database, the map pages),
                // copied to the user's folder when the version changes, as 002's start does.
                var caminhoConfiguracao = ConfiguracaoStorage.GetCaminhoConfiguracao();
                var versaoInstalada = File.Exists(caminhoConfiguracao) ? new Helpers.Configuracao.Configuracao(caminhoConfiguracao).Versao : new Version(0, 0, 0, 0);
                Cyreren.Core.Instalacao.Instalacao.CopiaArquivosPrimeiraUtilizacao(versaoInstalada, Assembly.GetExecutingAssembly().GetName().Version!);

                var preferenciasCarregadas = Preferencias.LoadPreferencias();
                AppContainer.Build(builder => builder.RegisterInstance<IPreferencias>(preferenciasCarregadas));
                var preferencias = Preferencias.GetPreferencias();
                MenuFixado = preferencias.MenuFixado;

                ThemeStorage.SetTheme(new ThemeService(preferencias.ConfiguracaoTema));
                TelemetriaStorage.RegistrarInicio();

                // Opened with a licence file (*.lcs): the settings window installs it.
                var arquivoLicenca = e.Args.FirstOrDefault(a => a.EndsWith(".lcs", StringComparison.OrdinalIgnoreCase) && File.Exists(a));
                if (arquivoLicenca != null)
                    new ConfiguracoesView(null!, arquivoLicenca).ShowDialog();

                var configuracao = ConfiguracaoStorage.GetConfiguracao();
                if (configuracao.PrimeiroAcesso)
                {
                    new frmBoasVindas().ShowDialog();
                    // Without a licence given in the welcome window, the demo database is opened.
                    if (!File.Exists(Path.Combine(Cyreren.Services.PastasPadrao.GetPastaMapas(), "idCliente.lcs")))
                        configuracao.BancoDemo = true;
                    configuracao.PrimeiroAcesso = false;
                    configuracao.SalvaPropriedades();
                }

                Database? database = configuracao.BancoDemo
                    ? await CarregaDemonstracaoAsync()
                    : await CarregaComLicencaAsync(configuracao.CaminhoBanco);

                if (database == null)
                {
                    Shutdown();
                    return;
                }

                VirtualDatabaseStorage.SetDatabase(database);
                MostraNovidades(preferencias);

                MainWindow = new frmMain();
                MainWindow.Show();
                _ = TelemetriaStorage.EnviaTelemetriaAsync(SessionSettings.Token);
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[App]: Erro ao iniciar");
                MessageBox.Show($"Não foi possível iniciar o Cyreren.\n\n{ex.Message}", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
                Shutdown(1);
            }
        }

        private static async Task<Database?> CarregaDemonstracaoAsync()
        {
            SessionSettings.EhDemonstracao = true;
            return await CarregaComProgressoAsync(progresso => VirtualDatabaseServices.GetVirtualDatabaseDemonstracaoAsync(progresso));
        }

        /// <summary>
        /// The licence must be valid before the sign-in; a missing or refused licence sends the user
        /// to the licence page of the settings and ends this start (saving there restarts the program).
        /// </summary>
        private static async Task<Database?> CarregaComLicencaAsync(string caminhoBanco)
        {
            Licenca? licenca = null;
            try
            {
                licenca = await LicencaStorage.GetLicencaAsync();
            }
            catch (Exception ex)
            {
                Log.Warning(ex, "[App]: Licença não obtida");
            }

            if (licenca == null || licenca.StatusLicenca != eStatusLicenca.Valida)
            {
                MessageBox.Show("Não foi possível validar sua licença. Verifique sua conexão à internet ou informe uma licença válida.",
                    "Licença", MessageBoxButton.OK, MessageBoxImage.Warning);
                new ConfiguracoesView(null!, eConfiguracoesAbaInicial.Licenca).ShowDialog();
                return null;
            }

            var login = new LoginView(licenca.Chave);
            login.ShowDialog();
            if (login.Usuario == null)
                return null;

            SessionSettings.Usuario = login.Usuario;
            SessionSettings.Token = login.Token;
            SessionSettings.Permissoes = login.Permissoes;
            SessionSettings.Cliente = login.Cliente;
            SessionSettings.EhDemonstracao = false;

            var caminhoNuvem = Cyreren.Services.CloudDatabaseServices.GetCloudDatabasePath();
            SessionSettings.BancoCaminho = string.IsNullOrWhiteSpace(caminhoBanco) ? caminhoNuvem : caminhoBanco;

            return await CarregaComProgressoAsync(progresso => SessionSettings.BancoCaminho == caminhoNuvem
                ? VirtualDatabaseServices.GetVirtualDatabaseCloudAsync(licenca.Chave, login.Usuario, login.Permissoes, progresso)
                : VirtualDatabaseServices.GetVirtualDatabaseLocalAsync(SessionSettings.BancoCaminho, licenca.Chave, login.Usuario, login.Permissoes, progresso));
        }

        /// <summary>
        /// Shows a small progress window while the database loads.
        /// </summary>
        private static async Task<Database> CarregaComProgressoAsync(Func<IProgress<double>, Task<Database>> carregar)
        {
            var barra = new ProgressBar { Height = 12, Width = 320, Minimum = 0, Maximum = 100, Margin = new Thickness(20) };
            var janela = new Window
            {
                Title = "Carregando o banco de dados...",
                Content = barra,
                SizeToContent = SizeToContent.WidthAndHeight,
                ResizeMode = ResizeMode.NoResize,
                WindowStartupLocation = WindowStartupLocation.CenterScreen
            };
            janela.Show();
            try
            {
                // Progress<T> reports on the UI thread it was made on.
                return await carregar(new Progress<double>(p => barra.Value = p <= 1 ? p * 100 : p));
            }
            finally
            {
                janela.Close();
            }
        }

        /// <summary>
        /// "What's new" once per new version (not on the very first start).
        /// </summary>
        private static void MostraNovidades(IPreferencias preferencias)
        {
            var versao = Assembly.GetExecutingAssembly().GetName().Version?.ToString() ?? "";
            if (preferencias.UltimaVersaoAberta == versao)
                return;

            if (!string.IsNullOrEmpty(preferencias.UltimaVersaoAberta))
                new NovidadesView().ShowDialog();

            preferencias.UltimaVersaoAberta = versao;
            preferencias.Salvar();
        }

        /// <summary>
        /// The reset asked for in Suporte: the user's preferences go, so the program starts with the
        /// default settings (licence, database choice and logs stay).
        /// </summary>
        private static void LimpaAppData()
        {
            var arquivo = Path.Combine(Cyreren.Services.PastasPadrao.GetPastaMapas(), "preferencias.json");
            if (File.Exists(arquivo))
                File.Delete(arquivo);
            Log.Information("[App]: Preferências redefinidas (-clean-appdata)");
        }
    }
}
