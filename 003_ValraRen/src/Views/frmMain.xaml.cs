using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using ValraRen.Helpers;
using ValraRen.Storages;
using ValraRen.Views.Controls.Abas;
using ValraRen.Views.Pagina;

namespace ValraRen.Views
{
    /// <summary>
    /// The main window: a borderless window whose title bar is TabsControl's tab strip, opened with
    /// the first analysis tab. Ctrl+Tab goes to the next tab, Ctrl+W closes the current one.
    /// </summary>
    public partial class frmMain : Window
    {
        /// <summary>
        /// Set by child windows while they are open; the main window is dimmed meanwhile.
        /// </summary>
        public bool JanelaFilhaVisivel
        {
            set => Sombra.Visibility = value ? Visibility.Visible : Visibility.Collapsed;
        }

        public frmMain()
        {
            InitializeComponent();
            ControleAbas.AdicionarAba(new PaginaView(true));

            InputBindings.Add(new KeyBinding(new Command(ControleAbas.SelecionaProximaAba), Key.Tab, ModifierKeys.Control));
            InputBindings.Add(new KeyBinding(new Command(ControleAbas.FecharAbaAtual), Key.W, ModifierKeys.Control));
        }

        private void ControleAbas_TabsAreaHeightChanged(object? sender, TabsAreaHeightChangedEventArgs e)
        {
            // The tab strip is the caption: dragging it moves the window.
            Chrome.CaptionHeight = ControleAbas.AlturaAreaTitulo;
        }

        private void Window_StateChanged(object? sender, EventArgs e)
        {
            ControleAbas.EstaMaximizado = WindowState == WindowState.Maximized;
        }

        private void Window_Closing(object? sender, CancelEventArgs e)
        {
            ControleAbas.Dispose();
            TelemetriaStorage.RegistrarEncerramento();
            Application.Current.Shutdown();
        }
    }
}
