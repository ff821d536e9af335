/*
 * Hosts the settings window around a view model built from the logged-in user's e-mail. On load it
 * runs the model's load step and, if a license path was passed in, applies that license. The
 * license tab's event applies a license the same way. Applying a license stores it through
 * LicencaStorage, downloads a new database and works out whether a restart is needed. While the
 * window is open, the main frmMain window is flagged as having a child window. On closing, that
 * flag is cleared and the process exits when the license is expired or, outside the demo database,
 * has no matching database.
 */
using ValraRen.Storages;
using ValraRen.Views;
using ValraRen.Views.Configuracoes.Menu;
using ValraRen.Views.Configuracoes.Paginas;
using Cyreren.Services.Licenciamento;
using Serilog;
using System;
using System.IO;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Configuracao = ValraRen.Helpers.Configuracao.Configuracao;

namespace ValraRen.Views.Configuracoes
{
    public partial class ConfiguracoesView : Window
    {
        private readonly ConfiguracoesViewModel _vm;
        /// <summary>
        /// Set only by the path constructor, after the chained constructor has finished; when
        /// non-blank it forces RequerReinicio to true.
        /// </summary>
        private readonly string? _caminhoLicencaInicial;

        public ConfiguracoesView(string emailUsuarioLogado)
        {
            Log.Information("[Configurações]: Iniciando...");
            try
            {
                _vm = new(emailUsuarioLogado);
                DataContext = _vm;
                // A close action already supplied by the view model is kept; only a missing one is
                // replaced by this window's Close.
                if (_vm.CloseAction == null)
                    _vm.CloseAction = Close;
                InitializeComponent();
                SelectAllTextsOnFocus();
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Configurações]: Erro");
                MessageBox.Show("Desculpe, ocorreu um erro ao carregar a tela de configurações", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
                // If construction fails, _vm may stay null, which is why later handlers guard it
                // with ThrowIfNull.
                Close();
            }
        }

        public ConfiguracoesView(string emailUsuarioLogado, eConfiguracoesAbaInicial abaInicial) : this(emailUsuarioLogado)
        {
            // Runs after the chained constructor, so MenuControle already exists from
            // InitializeComponent; the enum value is used directly as the menu index.
            MenuControle.SelecionarItem((int)abaInicial);
        }

        public ConfiguracoesView(string emailUsuarioLogado, string caminhoLicenca) : this(emailUsuarioLogado)
        {
            _caminhoLicencaInicial = caminhoLicenca;
        }

        #region Eventos componentes
        // Auto Select all text on focus
        void SelectAllTextsOnFocus()
        {
            try
            {
                // The class handler applies to every TextBox in the application, not just this
                // window, and each new window registers it again.
                EventManager.RegisterClassHandler(typeof(TextBox), UIElement.GotKeyboardFocusEvent, new KeyboardFocusChangedEventHandler(OnGotKeyboardFocus));
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Configurações]: Erro ao registrar evento de foco");
            }
        }

        private void OnGotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            try
            {
                var textBox = sender as TextBox;
                // Text is selected only when focus arrives while Tab is held, so clicking into a
                // box keeps the caret where it was clicked; read-only boxes are skipped.
                if (textBox != null && !textBox.IsReadOnly && e.KeyboardDevice.IsKeyDown(Key.Tab))
                {
                    textBox.SelectAll();
                }
            }
            catch
            {
                // ignora eventuais erros somente para não travar o foco
            }
        }

        /// <summary>
        /// A missing file only shows an error and returns, leaving the view model untouched; other
        /// exceptions are logged and rethrown to the caller.
        /// </summary>
        private async Task SetaNovaLicenca(string caminhoArquivoLicenca)
        {
            ArgumentNullException.ThrowIfNull(_vm);

            Log.Information("[Define nova licença]: Iniciando...");

            try
            {
                if (!File.Exists(caminhoArquivoLicenca))
                {
                    MessageBox.Show($"Não foi possível encontrar uma licença em \"{caminhoArquivoLicenca}\".", "Licença não encontrada", MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                // The order matters: the license is stored before the database download, and the
                // database type is set after the restart flag is computed.
                _vm.CarregandoVisivel = true;
                _vm.Licenca = await LicencaStorage.SetNovaLicencaAsyc(caminhoArquivoLicenca);
                await _vm.BaixaNovoBancoAsync();
                // A license given at window start always requires a restart; otherwise the view
                // model decides.
                _vm.RequerReinicio = !string.IsNullOrWhiteSpace(_caminhoLicencaInicial) || _vm.GetRequerReinicio();
                _vm.DefineNovoTipoBanco();
                _vm.CarregandoVisivel = false;

                if (_vm.LicencaValida)
                {
                    MessageBox.Show($"Nova licença atualizada!", this.Title, MessageBoxButton.OK, MessageBoxImage.Information);
                }
                else
                {
                    MessageBox.Show("Não foi possível validar sua licença online. Verifique sua conexão à internet ou se a licença atual ainda é válida.", "Validação de licença", MessageBoxButton.OK, MessageBoxImage.Error);
                }

                Log.Information("[Define nova licença]: Concluído com sucesso");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Define nova licença]: Erro");
                throw;
            }
            finally
            {
                Log.Information("[Define nova licença]: Finalizado");
            }
        }

        private void frmConfiguracoes1_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            ArgumentNullException.ThrowIfNull(_vm);

            // Clearing the main window's flag first means it happens even on the early returns
            // below.
            ClareiaTelaPrincipal();

            if (_vm.Licenca == null) return;

            //Caso licença esteja expirada o sistema é fechado
            if (_vm.Licenca.StatusLicenca == eStatusLicenca.EXPIRADA)
            {
                // Environment.Exit(0) ends the whole process, not just this window.
                Environment.Exit(0);
            }

            //Caso licença esteja sem correspondencia e o banco seja demo, continua
            Configuracao configuracao = ConfiguracaoStorage.GetConfiguracao();
            // A license without a matching database is tolerated only when the stored
            // configuration marks the database as demo.
            if (_vm.Licenca.StatusLicenca == eStatusLicenca.BANCO_SEM_CORRESPONDENCIA && !configuracao.BancoDemo)
            {
                Environment.Exit(0);
            }
        }

        private async void frmConfiguracoes_Loaded(object sender, RoutedEventArgs e)
        {
            ArgumentNullException.ThrowIfNull(_vm);

            try
            {
                // The model is loaded before the initial license is applied, and failures from
                // either step show the same message.
                await _vm.LoadAsync();
                if (!string.IsNullOrWhiteSpace(_caminhoLicencaInicial))
                    await SetaNovaLicenca(_caminhoLicencaInicial);
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Configurações]: Erro");
                MessageBox.Show("Desculpe, ocorreu um erro ao carregar a tela de configurações", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private async void LicencaView_LicencaAtualizada(object sender, SubstituirLicencaEventArgs e)
            => await SetaNovaLicenca(e.CaminhoArquivoLicenca);

        private void Window_Initialized(object sender, EventArgs e)
        {
            try
            {
                // Initialized fires before Loaded; any failure while flagging the main window is
                // ignored.
                EscureceTelaPrincipal();
            }
            catch { }
        }

        private void BancoDeDadosView_IrParaAbaLicenca(object sender, EventArgs e)
        {
            // Item 0 is the menu entry this handler uses for the license tab.
            MenuControle.SelecionarItem(0);
        }
        #endregion

        #region Metodos
        void ClareiaTelaPrincipal()
        {
            try
            {
                // Nothing is done when the main window is not a frmMain.
                if (Application.Current.MainWindow is not frmMain main)
                    return;
                main.JanelaFilhaVisivel = false;
            }
            catch { }
        }

        void EscureceTelaPrincipal()
        {
            // Unlike ClareiaTelaPrincipal, this lets exceptions reach its caller, which swallows
            // them.
            if (Application.Current.MainWindow is not frmMain main)
                return;
            main.JanelaFilhaVisivel = true;
        }
        #endregion
    }
}
