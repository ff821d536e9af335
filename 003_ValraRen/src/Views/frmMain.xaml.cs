using System.ComponentModel;
using System.Windows;
using ValraRen.Storages;

namespace ValraRen.Views
{
    /// <summary>
    /// The main window: a borderless window whose title bar is the tab strip of TabsControl
    /// (frmMain.Abas.cs), opened with the first analysis tab.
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
            IniciaAbas();
        }

        partial void IniciaAbas();

        partial void FechaAbas();

        private void Window_Closing(object? sender, CancelEventArgs e)
        {
            FechaAbas();
            TelemetriaStorage.RegistrarEncerramento();
            Application.Current.Shutdown();
        }
    }
}
