/*
 * Shows the license and account state of a settings page and handles its buttons for replacing the
 * license, signing out, managing users, upgrading and contacting sales. The host sets the state
 * through dependency properties. Whenever the Licenca property takes a new value, the static
 * OnLicencaChanged callback forwards to Atualiza, which recomputes LicencaValida. The weaver
 * attribute makes that property raise change notifications for bindings. Replacing a license does
 * not read the file here: the chosen path goes to LicencaAtualizada subscribers, and the host
 * decides what to do with it. Each click handler catches exceptions from its own steps, logs them
 * with Serilog and shows an error box instead of letting them propagate.
 */
using Microsoft.Win32;
using PropertyChanged;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Services;
using ValraRen.Views.Upgrade;
using Cyreren.Services.Licenciamento;
using Serilog;
using System;
using System.Diagnostics;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using MessageBox = System.Windows.MessageBox;

namespace ValraRen.Views.Configuracoes.Paginas
{
    [AddINotifyPropertyChangedInterface]
    public partial class LicencaView : UserControl
    {
        /// <summary>
        /// Raised only from SubstituirLicenca_Click, after the user confirms a file in the open
        /// dialog. If nothing is subscribed, the selected path is silently dropped.
        /// </summary>
        public event EventHandler<SubstituirLicencaEventArgs> LicencaAtualizada;

        #region Dependency properties

        /// <summary>
        /// Registered with OnLicencaChanged so LicencaValida follows the license. The callback
        /// fires only on a real value change and the default is null, so LicencaValida stays false
        /// until a non-null license is assigned.
        /// </summary>
        public static readonly DependencyProperty LicencaProperty = DependencyProperty.Register(
            nameof(Licenca), 
            typeof(Licenca),
            typeof(LicencaView), 
            new FrameworkPropertyMetadata(null, OnLicencaChanged));

        public Licenca Licenca
        {
            get => (Licenca) GetValue(LicencaProperty);
            set => SetValue(LicencaProperty, value);
        }

        public static readonly DependencyProperty RequerReinicioProperty = DependencyProperty.Register(
            nameof(RequerReinicio), 
            typeof(bool),
            typeof(LicencaView), 
            new FrameworkPropertyMetadata(false));

        public bool RequerReinicio
        {
            get => (bool) GetValue(RequerReinicioProperty);
            set => SetValue(RequerReinicioProperty, value);
        }

        public static readonly DependencyProperty UsuarioLogadoVisivelProperty = DependencyProperty.Register(
            nameof(UsuarioLogadoVisivel),
            typeof(bool),
            typeof(LicencaView),
            new FrameworkPropertyMetadata(false));

        public bool UsuarioLogadoVisivel
        {
            get => (bool) GetValue(UsuarioLogadoVisivelProperty);
            set => SetValue(UsuarioLogadoVisivelProperty, value);
        }

        public static readonly DependencyProperty LoginProperty = DependencyProperty.Register(
            nameof(Login),
            typeof(string),
            typeof(LicencaView),
            new FrameworkPropertyMetadata(string.Empty));

        public string Login
        {
            get => (string) GetValue(LoginProperty);
            set => SetValue(LoginProperty, value);
        }

        public static readonly DependencyProperty UsuarioAdministradorProperty = DependencyProperty.Register(
            nameof(UsuarioAdministrador),
            typeof(bool),
            typeof(LicencaView),
            new FrameworkPropertyMetadata(false));

        public bool UsuarioAdministrador
        {
            get => (bool) GetValue(UsuarioAdministradorProperty);
            set => SetValue(UsuarioAdministradorProperty, value);
        }

        public static readonly DependencyProperty UsuariosCarregadosProperty = DependencyProperty.Register(
            nameof(UsuariosCarregados),
            typeof(bool),
            typeof(LicencaView),
            new FrameworkPropertyMetadata(false));

        public bool UsuariosCarregados
        {
            get => (bool) GetValue(UsuariosCarregadosProperty);
            set => SetValue(UsuariosCarregadosProperty, value);
        }

        public static readonly DependencyProperty VersaoPadraoVisivelProperty = DependencyProperty.Register(
            nameof(VersaoPadraoVisivel),
            typeof(bool),
            typeof(LicencaView),
            new FrameworkPropertyMetadata(false));

        public bool VersaoPadraoVisivel
        {
            get => (bool) GetValue(VersaoPadraoVisivelProperty);
            set => SetValue(VersaoPadraoVisivelProperty, value);
        }

        public static readonly DependencyProperty VersaoIndustriaVisivelProperty = DependencyProperty.Register(
            nameof(VersaoIndustriaVisivel),
            typeof(bool),
            typeof(LicencaView),
            new FrameworkPropertyMetadata(false));

        public bool VersaoIndustriaVisivel
        {
            get => (bool) GetValue(VersaoIndustriaVisivelProperty);
            set => SetValue(VersaoIndustriaVisivelProperty, value);
        }

        public static readonly DependencyProperty UsuariosCadastradosProperty = DependencyProperty.Register(
            nameof(UsuariosCadastrados),
            typeof(int),
            typeof(LicencaView),
            new FrameworkPropertyMetadata(default(int)));

        public int UsuariosCadastrados
        {
            get => (int) GetValue(UsuariosCadastradosProperty);
            set => SetValue(UsuariosCadastradosProperty, value);
        }

        public static readonly DependencyProperty UsuariosDisponiveisProperty = DependencyProperty.Register(
            nameof(UsuariosDisponiveis),
            typeof(int),
            typeof(LicencaView),
            new FrameworkPropertyMetadata(default(int)));

        public int UsuariosDisponiveis
        {
            get => (int) GetValue(UsuariosDisponiveisProperty);
            set => SetValue(UsuariosDisponiveisProperty, value);
        }
        #endregion

        /// <summary>
        /// Only Atualiza writes this, so it never drifts from Licenca. The private setter keeps
        /// outside code from setting it directly.
        /// </summary>
        public bool LicencaValida { get; private set; }

        public LicencaView()
        {
            InitializeComponent();
        }

        private static void OnLicencaChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            // The callback is static and shared by every instance, so the pattern match both
            // guards the type and binds the instance whose state must be recomputed.
            if (dependencyObject is not LicencaView v)
            {
                return;
            }

            v.Atualiza();
        }

        private void Atualiza()
        {
            // Checking for null first avoids dereferencing a missing license. A null license, or
            // one with any status other than Valida (for example an expired one), yields false.
            LicencaValida = Licenca != null && Licenca.StatusLicenca == eStatusLicenca.Valida;
        }

        private void SubstituirLicenca_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // The helper builds an open-file dialog filtered to the lcs extension. A null
                // dialog is treated as nothing to do rather than as an error.
                var dialog = DialogGenerator.GetOpenFileDialog("lcs", "Arquivo de licença Cyreren");

                if (dialog == null)
                {
                    return;
                }

                // ShowDialog returns a nullable bool. GetValueOrDefault turns both null and false
                // (cancel or closing the dialog) into false, so only an explicit confirmation gets
                // past this check.
                if (dialog.ShowDialog().GetValueOrDefault() == false)
                {
                    return;
                }

                // The null-conditional call skips raising the event when there are no subscribers.
                // Any exception thrown by a subscriber is caught by the handler below and shown as
                // a license loading error.
                LicencaAtualizada?.Invoke(
                                            this, 
                                            new SubstituirLicencaEventArgs(dialog.FileName));
            }
            catch(Exception ex)
            {
                Log.Error(ex, "[Selecionar licença]: Erro");
                MessageBox.Show("Desculpe, ocorreu um erro ao carregar a licença", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void Desconectar_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Log.Information("[Desconectar]: Desconectando usuário...");

                // Any answer other than Yes, including closing the box, leaves the session
                // untouched and nothing is logged as disconnected.
                if (MessageBox.Show(
                                    "Deseja desconectar o usuário atual?\n\nSe sim, o Cyreren será reiniciado para você entrar com um novo usuário.",
                                    "Deseja desconectar?",
                                    MessageBoxButton.YesNo,
                                    MessageBoxImage.Question) != MessageBoxResult.Yes)
                {
                    return;
                }

                // Clears the password kept in the preferences object before relaunching, in line
                // with the confirmation text about signing in with another user.
                Preferencias.GetPreferencias().Senha = string.Empty;

                // MainModule may be null, hence the null-conditional. When no path is available,
                // the application still shuts down below, but without starting a new instance.
                var caminhoExe = Process.GetCurrentProcess().MainModule?.FileName;

                if (caminhoExe != null)
                {
                    Process.Start(caminhoExe);
                }

                Log.Information("[Desconectar]: Usuário desconectado com sucesso");

                // The new instance is started first, then this one shuts down with exit code 1.
                // Reversing the order could end the process before the relaunch happens.
                Application.Current.Shutdown(1);
            }
            catch(Exception ex)
            {
                Log.Error(ex, "[Desconectar]: Erro");
                MessageBox.Show("Desculpe, ocorreu um erro ao desconectar o usuário", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void GerenciarUsuarios_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Log.Information("[Gerenciar usuários]: Abrindo tela de gerenciamento de usuários...");

                // This message box blocks until the user dismisses it, so the instructions are
                // read before the external program opens.
                MessageBox.Show(
                                "A gestão de usuários é realizada pelo Cyreren Integrador.\n\nA seguir, entre com seus dados de acesso, clique em \"Configurações\" e depois em \"Usuários\".",
                                "Gerenciar usuários",
                                MessageBoxButton.OK,
                                MessageBoxImage.Information);

                // The path is built under the 32-bit Program Files folder. If the executable is
                // missing there, Process.Start throws and the catch below reports the failure.
                Process.Start(Path.Combine(
                    Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86),
                    "Cyreren", "Integrador", "Integrador.exe"));
            }
            catch(Exception ex)
            {
                Log.Error(ex, "[Gerenciar usuários]: Erro");
                MessageBox.Show("Desculpe, ocorreu um erro ao abrir a tela de gerenciamento de usuários.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void VersaoIndustria_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                var upgradeView = new UpgradeView();
                // The upgrade window opens as a dialog owned by the main window through the
                // project's extension overload. This handler waits until the dialog closes.
                upgradeView.ShowDialog(Application.Current.MainWindow);
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Versão indústria]: Erro");
                MessageBox.Show("Desculpe, ocorreu um erro ao abrir a tela de upgrade para a versão Indústria.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void EntreEmContato_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Log.Information("[Contato]: Abrindo página de contato...");

                MessageBox.Show(
                                "Contate-nos para maiores informações em como adquirir sua licença de uso do Cyreren BI.\n\nVocê será redirecionado para nossa página de contato.",
                                "Contato",
                                MessageBoxButton.OK,
                                MessageBoxImage.Information);

                // UseShellExecute must be true for an address to open in the default browser.
                // Without it, Process.Start treats the string as an executable path and fails.
                Process.Start(
                    new ProcessStartInfo("https://www.cyreren.example/contato") { UseShellExecute = true });
            }
            catch(Exception ex)
            {
                Log.Error(ex, "[Contato]: Erro");
                MessageBox.Show("Desculpe, ocorreu um erro ao abrir a página de contato.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
    }
}
