/*
 * Lets the user set a new password with a confirmation code, then sends the email, code, new
 * password and licence to AutenticacaoService.TrocarSenha. The two PasswordBox handlers copy their
 * text into Senha and Senha2, because PasswordBox.Password cannot be bound. The click handler
 * first runs ValidaSenha and calls the service only when it returns null. Processando is true
 * while that call is awaited, and every property raises PropertyChanged for the XAML bindings.
 */
using ValraRen.Services;
using System;
using System.Windows;
using System.Windows.Controls;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using ValraRen.Helpers.Extensions;

namespace ValraRen.Views.Autenticacao
{
    /// <summary>
    /// Interação lógica para DefinirNovaSenhaView.xam
    /// </summary>
    public partial class DefinirNovaSenhaView : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// Not exposed for binding; passed unchanged to TrocarSenha as its last argument.
        /// </summary>
        private string _licenca;
        public DefinirNovaSenhaView(string email, string licenca)
        {
            InitializeComponent();
            Email = email;
            _licenca = licenca;
        }


        #region Bindings e campos

        private bool _processando;
        /// <summary>
        /// Private setter, so only DefinirSenha_Click changes it. It is true only while TrocarSenha
        /// is awaited.
        /// </summary>
        public bool Processando
        {
            get => _processando;
            private set
            {
                if (_processando == value) return;

                _processando = value;
                OnPropertyChanged();
            }
        }

        private string _email = string.Empty;

        public string Email
        {
            get => _email;
            private set
            {
                // Ordinal comparison, so a change in letter case alone still counts as a change
                // and raises PropertyChanged.
                if (string.Equals(_email, value, StringComparison.Ordinal)) return;

                _email = value;
                OnPropertyChanged();
            }
        }

        private string _codigo = string.Empty;

        public string Codigo
        {
            get => _codigo;
            set
            {
                if (string.Equals(_codigo, value, StringComparison.Ordinal)) return;

                _codigo = value;
                OnPropertyChanged();
            }
        }

        private string _senha = string.Empty;

        public string Senha
        {
            get => _senha;
            set
            {
                if (string.Equals(_senha, value, StringComparison.Ordinal)) return;

                _senha = value;
                OnPropertyChanged();
            }
        }

        private string _senha2 = string.Empty;

        public string Senha2
        {
            get => _senha2;
            set
            {
                if (string.Equals(_senha2, value, StringComparison.Ordinal)) return;

                _senha2 = value;
                OnPropertyChanged();
            }
        }

        #endregion

        #region Eventos

        public event PropertyChangedEventHandler? PropertyChanged;



        #endregion

        #region Comandos de eventos

        /// <summary>
        /// Async void event handler. Failures from TrocarSenha are caught here, so they become an
        /// error box instead of escaping the handler.
        /// </summary>
        private async void DefinirSenha_Click(object sender, RoutedEventArgs e)
        {
            // A non-null result is the first failed rule; it is shown with a period appended, and
            // nothing is sent.
            string mensagem = ValidaSenha();
            if (mensagem != null)
            {
                MessageBox.Show(mensagem + ".", "Aviso", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            try
            {
                Processando = true;
                await AutenticacaoService.TrocarSenha(Email, Codigo, Senha, _licenca);
                // Reset before the modal success box so the busy state clears before the user
                // confirms. The catch block resets it as well.
                Processando = false;

                MessageBox.Show("Senha atualizada com sucesso!", "Sucesso", MessageBoxButton.OK, MessageBoxImage.Information);
                // Closes only on success; after an error the window stays open with its fields
                // kept, so the user can retry.
                Close();
            }
            catch (Exception ex)
            {
                Processando = false;
                MessageBox.Show("Não foi possível atualizar sua senha: " + ex.Message + ".", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void PasswordBox_PasswordChanged(object sender, RoutedEventArgs e)
        {
            // Any sender that is not a PasswordBox is ignored without changing Senha.
            if (!(sender is PasswordBox pb)) return;

            Senha = pb.Password;
        }

        private void PasswordBox_PasswordChanged_1(object sender, RoutedEventArgs e)
        {
            if (!(sender is PasswordBox pb)) return;

            // Feeds the confirmation value that ValidaSenha compares against Senha.
            Senha2 = pb.Password;
        }

        #endregion

        #region Eventos disparadores

        /// <summary>
        /// CallerMemberName fills in the calling property's name, so setters call this with no
        /// argument.
        /// </summary>
        protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
        {
            OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
        }

        protected virtual void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
        {
            PropertyChanged?.Invoke(this, eventArgs);
        }

        #endregion

        /// <summary>
        /// Returns the first failing rule, in order, or null when all pass. For example, Codigo
        /// "123" with Senha and Senha2 both "abc+1!" passes the first three checks and stops at the
        /// plus-sign check, before the strength rule. A whitespace-only Codigo counts as missing.
        /// The null or blank check on Senha runs before Senha.Equals is called.
        /// </summary>
        string ValidaSenha()
        {
            if (string.IsNullOrWhiteSpace(Codigo))
                return "Código de confirmação obrigatório";

            if (string.IsNullOrWhiteSpace(Senha))
                return "Senha obrigatória";

            // string.Equals is ordinal and case-sensitive, so "Abc1!" and "abc1!" do not match.
            if (!Senha.Equals(Senha2))
                return "Você deve digitar a mesma senha nos dois campos";

            if (Senha.Contains("+"))
                return "Por favor, evite utilizar o sinal de + em sua senha";

            if (!Senha.EhSenhaValida())
                return "A senha deve atender aos seguintes requisitos de segurança:\n\n- Possuir ao menos 6 caracteres;\n- Possuir ao menos uma letra, um número e um caractere especial";

            return null;
        }
    }
}
