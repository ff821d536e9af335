/*
 * Runs the login window. On load, it fills in the stored login from preferences, and also the
 * decrypted password when saving was chosen. The enter button first checks that both fields are
 * filled. It then calls the login service with the typed credentials and the license key given to
 * the constructor. Each response status leads to a message, an application shutdown, or, on
 * success, storing the result and closing. Callers read Usuario, Permissoes, Token and Cliente
 * once the window closes; this window assigns them only after a successful login that has both a
 * user and a token.
 */
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.Model;
using ValraRen.Views.Configuracoes;
using Cyreren.Services.Helpers;
using Cyreren.Services.Model;
using Serilog;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;

namespace ValraRen.Views.Autenticacao
{
    public partial class LoginView : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// The setter is private, so only SalvaLogin assigns the user. Like the other properties
        /// here, it raises PropertyChanged only when the new value differs by Equals, so bindings
        /// do not refresh on repeated assignments.
        /// </summary>
        public Usuario Usuario
        {
            get => _usuario;
            private set
            {
                if (Equals(_usuario, value))
                    return;
                _usuario = value;
                OnPropertyChanged();
            }
        }
        public List<ConjuntoPermissao> Permissoes
        {
            get => _permissoes;
            private set
            {
                if (Equals(_permissoes, value))
                    return;
                _permissoes = value;
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// Token uses an ordinal comparison, so only an exact character-by-character change counts
        /// as new and raises PropertyChanged.
        /// </summary>
        public string Token
        {
            get => _token;
            set
            {
                if (string.Equals(_token, value, StringComparison.Ordinal))
                    return;
                _token = value;
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// May still be null after a successful login, because SalvaLogin accepts a nullable client
        /// from the login response.
        /// </summary>
        public ClienteCRM Cliente
        {
            get => _cliente;
            set
            {
                if (Equals(_cliente, value))
                    return;
                _cliente = value;
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// Bound to the form's save-password option. CarregaLogin sets it from stored preferences,
        /// and SalvaLogin reads it to decide whether the password is stored.
        /// </summary>
        public bool SalvarSenha
        {
            get => _salvarSenha;
            set
            {
                if (_salvarSenha == value) return;
                _salvarSenha = value;
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// True for the duration of the login call and reset in the finally block, so any binding
        /// on it reflects progress even when the call throws.
        /// </summary>
        public bool Carregando
        {
            get => _carregando;
            set
            {
                if (_carregando == value) return;
                _carregando = value;
                OnPropertyChanged();
            }
        }

        public event PropertyChangedEventHandler? PropertyChanged;

        /// <summary>
        /// The license key is used for the login request and is also handed to the password
        /// recovery dialog.
        /// </summary>
        private readonly string _chaveLicenca;
        private Usuario? _usuario;
        private List<ConjuntoPermissao>? _permissoes;
        private string? _token;
        private ClienteCRM? _cliente;
        private bool _salvarSenha;
        private bool _carregando;

        public LoginView(string chaveLicenca)
        {
            InitializeComponent();
            _chaveLicenca = chaveLicenca;
        }

        /// <summary>
        /// This is an async void event handler, so the try/catch inside must handle every failure;
        /// an exception that escaped here could not be caught by the caller.
        /// </summary>
        private async void btnEntrar_Click(object sender, RoutedEventArgs e)
        {
            // Validation shows its own message and moves focus, so a false result simply ends the
            // handler without touching Carregando.
            if (!ValidaCampos()) return;

            try
            {
                Log.Information("[Login]: Iniciando...");
                Carregando = true;

                var login = await CrmServices.LoginAsync(
                    txtCodigo.Text,
                    txtSenha.Password,
                    _chaveLicenca
                );

                switch (login.StatusRetorno)
                {
                    // This status ends the whole application after the message instead of just
                    // leaving the window open.
                    case eLoginResponse.LicencaSemLoginNaNuvem:
                        MessageBox.Show("Desculpe, a versão do seu Cyreren Integrador é muito antiga e não é mais suportada.\n\nEntre em contato com a Cyreren pelo suporte@empresa.example para habilitar a nova versão.",
                            "Cyreren desatualizado no servidor",
                            MessageBoxButton.OK,
                            MessageBoxImage.Stop);
                        Application.Current.Shutdown();
                        break;

                    case eLoginResponse.SenhaInvalida:
                        MessageBox.Show(
                            messageBoxText: "Usuário ou senha inválidos.\n\nSe não se lembrar de sua senha, clique no botão \"Esqueci minha senha\".",
                            caption: "Não foi possível acessar",
                            button: MessageBoxButton.OK,
                            icon: MessageBoxImage.Warning
                        );
                        break;

                    case eLoginResponse.ErroDesconhecido:
                        MessageBox.Show(
                            messageBoxText: "Ocorreu um erro ao tentar acessar o Cyreren com seu login. Verifique sua conexão com a internet e tente novamente.",
                            caption: "Não foi possível acessar",
                            button: MessageBoxButton.OK,
                            icon: MessageBoxImage.Warning
                        );
                        break;

                    case eLoginResponse.SemConexao:
                        MessageBox.Show(
                            messageBoxText: "Não foi possível validar seu login. Por favor, verifique sua conexão à internet e tente novamente.",
                            caption: "Sem conexão",
                            button: MessageBoxButton.OK,
                            icon: MessageBoxImage.Warning
                        );
                        break;

                    case eLoginResponse.Sucesso:
                        // On Sucesso without a user or a token, nothing is stored and the window
                        // stays open with no message. The same happens for any status not listed,
                        // through the default branch.
                        if (login.Usuario != null && login.Token != null)
                        {
                            SalvaLogin(login.Usuario, login.Permissoes, login.Token, login.Cliente);
                            Close();
                        }
                        break;

                    default:
                        break;
                }
            }
            catch (Exception ex)
            {
                // Any exception from the service call or from SalvaLogin is logged and reported as
                // a generic connection problem; the window stays open for another try.
                Log.Error(ex, "[Login]: Erro");
                MessageBox.Show(
                    messageBoxText: "Não foi possível completar o login no Cyreren. Verifique se sua conexão à internet está ativa e tente novamente.",
                    caption: "Erro ao entrar",
                    button: MessageBoxButton.OK,
                    icon: MessageBoxImage.Warning
                );
            }
            finally
            {
                // Runs on every path, including the shutdown case and after Close, so the loading
                // state is always cleared.
                Carregando = false;
                Log.Information("[Login]: Finalizado");
            }

        }

        /// <summary>
        /// Valida campos do formulário
        /// </summary>
        private bool ValidaCampos()
        {

            // The login is checked before the password, so only the first missing field is
            // reported and focused.
            if (string.IsNullOrWhiteSpace(txtCodigo.Text))
            {
                MessageBox.Show(
                    messageBoxText: "Preencha seu login para acessar o Cyreren.",
                    caption: "Login obrigatório",
                    button: MessageBoxButton.OK,
                    icon: MessageBoxImage.Warning
                );
                txtCodigo.Focus();
                return false;
            }

            if (string.IsNullOrWhiteSpace(txtSenha.Password))
            {
                MessageBox.Show(
                    messageBoxText: "Preencha sua senha para acessar o Cyreren.",
                    caption: "Senha obrigatória",
                    button: MessageBoxButton.OK,
                    icon: MessageBoxImage.Warning
                );
                txtSenha.Focus();
                return false;
            }

            return true;
        }

        /// <summary>
        /// Carrega configurações armazenadas para preencher os campos.
        /// </summary>
        private void CarregaLogin()
        {
            var preferencias = Preferencias.GetPreferencias();
            txtCodigo.Text = preferencias.Login;
            // The password box stays empty when nothing is stored or saving is off. For example, a
            // stored encrypted value with SalvarSenha false still yields "", and the value is
            // decrypted only when both conditions allow it.
            txtSenha.Password = string.IsNullOrWhiteSpace(preferencias.Senha) || !preferencias.SalvarSenha
                ? ""
                : CriptografiaHelpers.DesencriptarParaComputadorAtual(preferencias.Senha);
            SalvarSenha = preferencias.SalvarSenha;
        }

        /// <summary>
        /// Salva os dados do login para uso posterior.
        /// </summary>
        private void SalvaLogin(Usuario usuario, List<ConjuntoPermissao> permissoes, string token, ClienteCRM? cliente)
        {
            var preferencias = Preferencias.GetPreferencias();
            preferencias.Login = txtCodigo.Text;
            // The login text is always stored, even when the password is not, so the next load can
            // prefill the login field.
            preferencias.SalvarSenha = SalvarSenha;
            // The password is stored encrypted for this computer only when SalvarSenha is true;
            // otherwise the stored value is cleared.
            preferencias.Senha = SalvarSenha
                ? CriptografiaHelpers.EncriptarParaComputadorAtual(txtSenha.Password)
                : "";

            // These assignments raise PropertyChanged only for values that actually changed; the
            // result properties are set after the preferences are updated.
            Usuario = usuario;
            Permissoes = permissoes;
            Token = token;
            Cliente = cliente;
        }

        /// <summary>
        /// CarregaLogin must run before the focus choice, because focus depends on whether a stored
        /// login filled the login field.
        /// </summary>
        private void frmAutenticacao_Loaded(object sender, RoutedEventArgs e)
        {
            CarregaLogin();

            // With no stored login, the cursor goes to the login field; otherwise it goes straight
            // to the password.
            if (string.IsNullOrWhiteSpace(txtCodigo.Text))
            {
                txtCodigo.Focus();
            }
            else
            {
                txtSenha.Focus();
            }

            TelemetriaStorage.RegistrarEvento("Janela de login");
        }

        private void btnOutroBanco_Click(object sender, RoutedEventArgs e)
        {
            // Opens the configuration window on its database tab, with this login window as owner.
            var configView = new ConfiguracoesView(null, eConfiguracoesAbaInicial.BancoDeDados);
            configView.ShowDialog(this);
        }

        private void EsqueciSenha_Click(object sender, RoutedEventArgs e)
        {
            // The text currently in the login field is passed as the recovery dialog's initial
            // email, along with the same license key used for login.
            var configView = new RecuperarSenhaView(this._chaveLicenca, this.txtCodigo.Text);
            configView.ShowDialog(this);
        }

        protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
        {
            // The CallerMemberName attribute fills in the calling property's name, so the setters
            // above can call this without arguments.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
