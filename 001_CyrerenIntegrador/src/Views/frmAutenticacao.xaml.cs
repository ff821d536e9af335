/*
 * Login window that gates access to the integrator. It pre-fills the last email from the stored
 * preferences, then checks that both fields are filled. Next it calls the remote login and accepts
 * only a user whose client's license key matches the license given to the constructor and who is
 * an administrator. On success it stores Usuario, Cliente and Token, saves the email and closes.
 * On failure the window stays open and those properties keep their earlier values.
 */
using System;
using System.ComponentModel;
using Cyreren.Core.API;
using Cyreren.Core.Licenciamento;
using Cyreren.Core.Model;
using Cyreren.Core.Seguranca;
using Cyreren.Integrador.Model;
using Cyreren.Integrador.Services;
using Serilog;
using System.Windows;

namespace Cyreren.Integrador.Views
{
    /// <summary>
    /// Interaction logic for frmAutenticacao.xaml
    /// </summary>
    public partial class frmAutenticacao : Window, INotifyPropertyChanged
    {
        #region Properties

        private readonly Licenca _licenca;

        private string _email;
        private bool _aguarde;
        private Usuario _usuario;
        private ClienteCRM _cliente;
        private string _token;

        public string Email
        {
            get => _email;
            set
            {
                if (string.Equals(_email, value, StringComparison.Ordinal))
                    return;

                _email = value;

                this.OnPropertyChanged(nameof(Email));
            }
        }

        public bool Aguarde
        {
            get => _aguarde;
            set
            {
                if (_aguarde == value)
                    return;

                _aguarde = value;

                this.OnPropertyChanged(nameof(Aguarde));
            }
        }

        public Usuario Usuario
        {
            get => _usuario;
            set
            {
                if (Equals(_usuario, value))
                    return;

                _usuario = value;

                this.OnPropertyChanged(nameof(Usuario));
            }
        }

        public ClienteCRM Cliente
        {
            get => _cliente;
            private set
            {
                if (Equals(_cliente, value))
                    return;

                _cliente = value;

                this.OnPropertyChanged(nameof(Cliente));
            }
        }
        
        public string Token
        {
            get => _token;
            private set
            {
                if (string.Equals(_token, value, StringComparison.Ordinal))
                    return;

                _token = value;

                this.OnPropertyChanged(nameof(Token));
            }
        }

        #endregion

        #region Metodos

        public frmAutenticacao(Licenca licenca)
        {
            // The license is required because Login compares its key with the key returned by the
            // server.
            this._licenca = licenca ?? throw new ArgumentNullException(nameof(licenca));
            InitializeComponent();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // Missing preferences give an empty email, and focus then goes to the email box;
                // otherwise it goes straight to the password.
                this.Email = PreferenciasServices.GetPreferencias()?.EmailLogin ?? "";
                if (string.IsNullOrWhiteSpace(this.Email))
                    this.EmailText.Focus();
                else
                    this.txtSenha.Focus();
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Autenticação]: Erro");
                MessageBox.Show($"Desculpe, não foi possível abrir o Cyreren Integrador.\n\nSe o problema persistir, tenta reinstalar o sistema." +
                    $"\n\nDetalhes: {ex.Message}", "Erro ao abrir", MessageBoxButton.OK, MessageBoxImage.Error);
                // Any failure while loading ends the whole application, not just this window.
                Application.Current.Shutdown(0);
            }
        }

        private async void btnEntrar_Click(object sender, RoutedEventArgs e)
        {
            Log.Information("[Autenticação]: Iniciando...");

            try
            {
                // Aguarde stays true across the awaited login and is cleared in finally on every
                // outcome.
                this.Aguarde = true;

                // Validation, login, saving and closing run in this order, so the email is saved
                // and the window closed only after a successful login.
                this.Validar();

                await this.Login();

                this.SalvarPreferencias();

                this.Close();
            }
            catch (ArgumentException ex)
            {
                MessageBox.Show(ex.Message, "Erro ao logar", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                Log.Warning(ex.Message, "[Autenticação]: Erro");
            }
            catch (UnauthorizedAccessException ex)
            {
                MessageBox.Show($"Não foi possível acessar o Cyreren Integrador: {ex.Message}.", "Erro ao entrar", MessageBoxButton.OK, MessageBoxImage.Exclamation);
                Log.Warning(ex.Message, "[Autenticação]: Erro");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Autenticação]: Erro");
                MessageBox.Show($"Não foi possível entrar no Cyreren Integrador.\n\nDetalhes: {ex.Message}", "Erro ao entrar", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                this.Aguarde = false;
                Log.Information("[Autenticação]: Finalizado");
            }
        }

        private void Validar()
        {
            // Focus moves to the offending field before throwing, so the user lands on it after
            // dismissing the message.
            if (string.IsNullOrWhiteSpace(this.Email))
            {
                this.EmailText.Focus();
                throw new ArgumentException("Digite seu email para entrar no Cyreren Integrador.");
            }
            if (string.IsNullOrWhiteSpace(this.txtSenha.Password))
            {
                this.txtSenha.Focus();
                throw new ArgumentException("Digite sua senha para entrar no Cyreren Integrador.");
            }
        }

        private void SalvarPreferencias()
        {
            var pref = PreferenciasServices.GetPreferencias();
            pref.EmailLogin = this.Email;
            PreferenciasServices.SavePreferencias(pref);
        }

        private async System.Threading.Tasks.Task Login()
        {
            var login = await UsuarioCliente.LoginAsync(this.Email, this.txtSenha.Password);
            // A missing result, client or user all produce the same message. The license and
            // administrator checks follow in that order.
            if (login == null || login.Cliente == null || login.Usuario == null)
                throw new UnauthorizedAccessException("Usuário não encontrado");
            if (login.Cliente.ChaveLicenca != this._licenca.Chave)
                throw new UnauthorizedAccessException("Usuário não encontrado para a licença de uso atual");
            if (!login.Usuario.Administrador)
                throw new UnauthorizedAccessException("Usuário sem permissão de acesso de administrador");

            // The properties are assigned only after every check passes, so a rejected login
            // leaves them untouched.
            this.Usuario = login.Usuario;
            this.Cliente = login.Cliente;
            this.Token = login.Token;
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
