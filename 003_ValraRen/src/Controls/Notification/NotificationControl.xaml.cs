/*
 * NotificationControl shows a transient message. ShowNotification picks the colours for the given
 * eTipoNotificacao, slides the control in, waits, fades it out and collapses it. The counter
 * _notificacaoAtual marks each call, so a newer call takes over and any older pending call stops
 * before it fades or hides anything.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;

namespace ValraRen.Controls.Notification
{
    /// <summary>
    /// Interação lógica para NotificationControl.xam
    /// </summary>
    public partial class NotificationControl : UserControl, INotifyPropertyChanged
    {
        private const int SEGUNDOS_EM_EXIBICAO = 2;

        /// <summary>
        /// Incremented by every ShowNotification call. Each call keeps its own copy to check
        /// whether it is still the latest.
        /// </summary>
        private int _notificacaoAtual;

        private string _texto = string.Empty;
        public string Texto
        {
            get => _texto;
            private set
            {
                if(Equals(_texto, value))
                    return;

                _texto = value;
                OnPropertyChanged(nameof(Texto));
            }
        }

        private Brush _corDeFundo = Brushes.White;
        public Brush CorDeFundo
        {
            get => _corDeFundo;
            private set
            {
                if(Equals(_corDeFundo, value))
                    return;

                _corDeFundo = value;
                OnPropertyChanged(nameof(CorDeFundo));
            }
        }

        private Brush _corDoTexto = Brushes.Black;
        public Brush CorDoTexto
        {
            get => _corDoTexto;
            private set
            {
                if(Equals(_corDoTexto, value))
                    return;

                _corDoTexto = value;
                OnPropertyChanged(nameof(CorDoTexto));
            }
        }

        public event PropertyChangedEventHandler? PropertyChanged;

        public NotificationControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Built per instance from application resources, so CorPadrao, CorOtimo, CorRuim and
        /// CorPessimo must all be defined or construction throws. A tipo missing from the map makes
        /// the indexer throw.
        /// </summary>
        private Dictionary<eTipoNotificacao, (Brush Fundo, Brush Texto)> Cores = new()
        {
            { eTipoNotificacao.Informacao, (Brushes.White, (SolidColorBrush)Application.Current.FindResource("CorPadrao")) },
            { eTipoNotificacao.Sucesso, ((SolidColorBrush)Application.Current.FindResource("CorOtimo"), Brushes.White) },
            { eTipoNotificacao.Alerta, ((SolidColorBrush)Application.Current.FindResource("CorRuim"), Brushes.White) },
            { eTipoNotificacao.Erro, ((SolidColorBrush)Application.Current.FindResource("CorPessimo"), Brushes.White) }
        };


        public async void ShowNotification(string texto, eTipoNotificacao tipo)
        {
            int exibicao = ++_notificacaoAtual;

            this.Texto = texto;

            this.CorDeFundo = Cores[tipo].Fundo;
            this.CorDoTexto = Cores[tipo].Texto;

            // Resetting the opacity and moving Root one full width to the right gives each showing
            // the same starting point for the slide-in.
            Root.Opacity = 1;
            Root.RenderTransform = new TranslateTransform(ActualWidth, 0);
            this.Visibility = Visibility.Visible;

            // Inicie a animação de entrada
            (FindResource("SlideInAnimation") as Storyboard)?.Begin();

            // Example: call A at t=0 takes token 1 and call B at t=1 takes token 2. At t=2, A sees
            // 2 ≠ 1 and returns. B fades at t=3 and collapses at t=4.
            await Task.Delay(SEGUNDOS_EM_EXIBICAO * 1000);
            if(exibicao != _notificacaoAtual)
                return;

            // Inicie a animação de saída
            (FindResource("FadeOutAnimation") as Storyboard)?.Begin();

            // Waits one second after starting the fade-out. A newer call in that window keeps the
            // control visible.
            await Task.Delay(1000);
            if(exibicao != _notificacaoAtual)
                return;
            this.Visibility = Visibility.Collapsed;
        }

        protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
