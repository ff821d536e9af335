/*
 * Window where the user writes a comment and sends it together with an e-mail, the application
 * version and a demo flag. Sugestao and EmailAnonimo raise PropertyChanged when they change. A
 * change to Sugestao also raises PermiteEnviar, so anything bound to it re-reads whether the text
 * is empty. After confirmation, the click handler awaits EnviarSugestao, which gathers the e-mail,
 * the assembly version and the text and passes them to CrmServices.EnviarSugestao. Success shows a
 * thank-you and closes the window; failure logs the error and shows a message while the typed text
 * stays in place.
 */
using ValraRen.Services;
using ValraRen.Storages;
using Serilog;
using System;
using System.ComponentModel;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;

namespace ValraRen.Views.Configuracoes
{
    /// <summary>
    /// Interaction logic for EnviarSugestaoView.xaml
    /// </summary>
    public partial class EnviarSugestaoView : Window, INotifyPropertyChanged
    {
        private string _sugestao;
        private bool _emailAnonimo;

        #region [ Propriedades públicas ]

        public bool Enviando { get; private set; }

        /// <summary>
        /// False for null, empty or whitespace-only text; for example "   " gives false and "a"
        /// gives true.
        /// </summary>
        public bool PermiteEnviar => !String.IsNullOrWhiteSpace(Sugestao);

        public string Sugestao
        {
            get
            {
                return _sugestao;
            }
            set
            {
                // The comparison is ordinal, so a change in letter case alone counts as a new
                // value; an identical string returns early and raises no notifications.
                if (String.Equals(_sugestao, value, StringComparison.Ordinal))
                {
                    return;
                }

                _sugestao = value;
                // PermiteEnviar is computed and has no setter, so it is announced here whenever
                // the text it reads changes.
                OnPropertyChanged(nameof(PermiteEnviar));
                OnPropertyChanged(nameof(Sugestao));
            }
        }

        public bool EmailAnonimo
        {
            get
            {
                return _emailAnonimo;
            }
            set
            {
                // Assigning the current value returns early, so a repeated value raises no
                // notification.
                if (_emailAnonimo == value)
                {
                    return;
                }

                _emailAnonimo = value;
                OnPropertyChanged(nameof(EmailAnonimo));
            }
        }

        #endregion

        #region [ Construtores ]

        public EnviarSugestaoView()
        {
            InitializeComponent();
        }

        #endregion

        #region [ Métodos privados ]

        private async void EnviarComentarios_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Answering No does nothing and leaves the window open. The try also covers the
                // prompt, so an exception from any step is logged and shown.
                if (MessageBox.Show("Deseja enviar seus comentários à equipe da Cyreren?", "Enviar comentários", MessageBoxButton.YesNo, MessageBoxImage.Information) == MessageBoxResult.Yes)
                {
                    Enviando = true;
                    await EnviarSugestao();
                    Enviando = false;
                    MessageBox.Show("Agradecemos pelos seus comentários! Em breve ele será lido e avaliado por nossa equipe.", "Mensagem enviada", MessageBoxButton.OK, MessageBoxImage.Information);
                    Log.Information("[Enviar sugestão]: Sugestão enviada");
                    Close();
                }
            }
            catch (Exception ex)
            {
                // Reset here because the reset after the await is skipped when sending throws.
                Enviando = false;
                Log.Error(ex, "[Enviar sugestão]: Erro");
                MessageBox.Show("Desculpe, houve um erro ao enviar sua sugestão.\n\nVerifique sua conexão à internet e tente novamente.\n\nCaso o problema persista, você pode escrever diretamente para suporte@fornecedor.example.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private async Task EnviarSugestao()
        {
            string email = ObterEmail();

            string versaoValraRen = Assembly.GetExecutingAssembly().GetName().Version.ToString();

            await CrmServices.EnviarSugestao(email, SessionSettings.EhDemonstracao, versaoValraRen, Sugestao);
        }

        /// <summary>
        /// Returns an empty string in three cases: anonymous is ticked, the session is a demo, or
        /// there is no user or no e-mail. Otherwise it returns the logged-in user's e-mail. The
        /// anonymous flag is checked first.
        /// </summary>
        private string ObterEmail()
        {
            if (EmailAnonimo)
            {
                return "";
            }

            if (SessionSettings.EhDemonstracao)
            {
                return "";
            }

            return SessionSettings.Usuario?.Email ?? "";
        }

        #endregion

        #region [ Implementação da INotifyPropertyChanged ]

        /// <summary>
        /// The field target places NonSerialized on the event's compiler-generated backing field,
        /// which keeps subscribers out of binary serialization of this object.
        /// </summary>
        [field: NonSerialized]
        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged([CallerMemberName] string propertyName = null) => OnPropertyChanged(new PropertyChangedEventArgs(propertyName));

        protected virtual void OnPropertyChanged(PropertyChangedEventArgs eventArgs) => PropertyChanged?.Invoke(this, eventArgs);


        #endregion

    }
}
