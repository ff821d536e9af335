/*
 * Support settings page whose buttons either open vendor web pages in the default browser, open
 * the suggestion or error-report dialogs, or reset the application. The reset asks for
 * confirmation, relaunches the executable with a cleanup argument, and then shuts the current
 * instance down.
 */
using ValraRen.Helpers.Extensions;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Configuracoes.Paginas
{
    /// <summary>
    /// Interação lógica para SuporteView.xam
    /// </summary>
    public partial class SuporteView : UserControl
    {
        public SuporteView()
        {
            InitializeComponent();
        }

        private void Manual_Click(object sender, RoutedEventArgs e)
        {
            MessageBox.Show("Você será redirecionado ao manual do Cyreren na internet.", "Manual", MessageBoxButton.OK, MessageBoxImage.Information);
            // UseShellExecute must be true for Process.Start to hand a URL to the default browser
            // on .NET Core and later, where it defaults to false.
            Process.Start(new ProcessStartInfo("https://www.vendor.example/manual/?utm_source=valraren-configuracoes") { UseShellExecute = true });
        }

        private void SolicitarSuporte_Click(object sender, RoutedEventArgs e)
        {
            MessageBox.Show("Você será redirecionado à nossa pagina de suporte na internet.", "Suporte", MessageBoxButton.OK, MessageBoxImage.Information);
            Process.Start(new ProcessStartInfo("https://www.vendor.example/fale-com-a-gente/?utm_source=valraren-configuracoes") { UseShellExecute = true });
        }

        private void EnviarSugestao_Click(object sender, RoutedEventArgs e)
        {
            new EnviarSugestaoView().ShowDialog(Application.Current.MainWindow);
        }

        /// <summary>
        /// Only an explicit Yes continues; closing the box or choosing No leaves everything
        /// untouched.
        /// </summary>
        private void RedefinirCyreren_Click(object sender, RoutedEventArgs e)
        {
            var result = MessageBox.Show("Esse procedimento irá redefinir o Cyreren nesse computador, limpando senhas salvas e preferências de uso.\n\nDeseja realmente continuar?", "Restaurar Cyreren", MessageBoxButton.YesNo, MessageBoxImage.Warning);

            if (result != MessageBoxResult.Yes)
            {
                return;
            }

            MessageBox.Show("O Cyreren será reiniciado com as definições padrões.", "Aviso", MessageBoxButton.OK, MessageBoxImage.Information);

            // MainModule can be null. In that case no new instance is started, but the shutdown
            // below still runs.
            var fileName = Process.GetCurrentProcess().MainModule?.FileName;
            if (fileName != null)
            {
                Process.Start(fileName, "-clean-appdata");
            }

            // The new instance is started before this one exits with code 1.
            Application.Current.Shutdown(1);
        }

        private void EnviarRelatorioErro_Click(object sender, RoutedEventArgs e)
        {
            // Unlike the suggestion dialog, this one is opened with the parameterless ShowDialog,
            // without passing the main window.
            new EnviarRelatorioErroView().ShowDialog();
        }
    }
}
