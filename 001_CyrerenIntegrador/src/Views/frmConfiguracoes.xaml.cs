/*
 * Shows the signed-in user's e-mail, the running assembly version and the client's license data
 * (company name, user limit, daily geolocations, whether the plan is Industria) in a window bound
 * to itself, and offers buttons that open web pages or an upgrade dialog. The constructor stores
 * the client, user and token and sets itself as DataContext. The version and license values are
 * filled only when the window loads. The PropertyChanged attribute weaves change notification into
 * the property setters, so values assigned after binding still reach the screen.
 */
using System;
using System.ComponentModel;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using PropertyChanged;
using Cyreren.Core.Model;
using Cyreren.Core.Seguranca;
using Cyreren.Integrador.Helpers.Extensions;

namespace Cyreren.Integrador.Views
{
    [AddINotifyPropertyChangedInterface]
    public partial class frmConfiguracoes : Window, INotifyPropertyChanged
    {
        /// <summary>
        /// Kept so Window_Loaded can read the license fields after construction rather than in the
        /// constructor.
        /// </summary>
        private ClienteCRM _cliente;
        private Usuario _usuario;
        /// <summary>
        /// Only used to open the upgrade dialog.
        /// </summary>
        private string _token;

        #region Construtor

        public frmConfiguracoes(ClienteCRM cliente, Usuario usuario, string token)
        {
            if (cliente == null)
                throw new ArgumentNullException(nameof(cliente));

            if (usuario == null)
                throw new ArgumentNullException(nameof(usuario));

            // A blank or whitespace-only token is rejected with the same exception type as a null
            // one.
            if (string.IsNullOrWhiteSpace(token))
                throw new ArgumentNullException(nameof(token));

            // Must run before DataContext is set so the XAML elements exist when the bindings
            // attach.
            InitializeComponent();

            _cliente = cliente;
            _usuario = usuario;
            _token = token;
            EmailUsuario = usuario.Email;

            DataContext = this;
        }

        #endregion

        #region Propriedades

        /// <summary>
        /// Stays null until Window_Loaded runs, so the bound text is empty while the window is
        /// being built.
        /// </summary>
        public string Versao { get; private set; }

        public string EmailUsuario { get; private set; }

        public string NomeEmpresa { get; private set; }

        public int LimiteUsuarios { get; private set; }

        public int GeolocalizacoesDiarias { get; private set; }

        public bool PacoteIndustria { get; private set; }

        #endregion

        #region Eventos INotifyPropertyChanged

        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

        #region Eventos

        private void CarregaDadosLicenca()
        {
            NomeEmpresa = _cliente.RazaoSocial;
            LimiteUsuarios = _cliente.Usuarios;
            GeolocalizacoesDiarias = _cliente.GeolocalizacaoDiaria;
            // True only for the Industria plan; every other plan value gives false.
            PacoteIndustria = _cliente.Plano == ePlano.Industria;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            Versao = $"Versão {Assembly.GetExecutingAssembly().GetName().Version}";

            CarregaDadosLicenca();
        }

        private void BotaoFechar_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }

        private void BotaoVisitarSite_Click(object sender, RoutedEventArgs e)
        {
            // UseShellExecute is required on .NET Core and later, where it defaults to false and
            // Process.Start cannot open a URL in the default browser without it.
            System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("https://www.exemplo.example/") { UseShellExecute = true });
        }

        private void BotaoAumentarLimites_Click(
            object sender,
            RoutedEventArgs e
        )
        {
            MessageBox.Show(
                "Você pode aumentar o número de geolocalizações diárias e o limite de usuários no Cyreren, além de adquirir outras vantagens.\n\nEntre contato conosco e pergunte sobre os novos planos.",
                "Migração de plano",
                MessageBoxButton.OK,
                MessageBoxImage.Asterisk
            );

            // Runs only after the user dismisses the message box, because MessageBox.Show blocks
            // until then.
            System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("https://www.exemplo.example/contato") { UseShellExecute = true });
        }

        private void BotaoContratarIndustria_Click(
            object sender,
            RoutedEventArgs e
        )
        {
            MessageBox.Show(
                "Obrigado pelo interesse no \"Pacote de Benefícios Indústria\".\n\nPara saber mais, você será redirecionado à nossa página de contato.\n\nSe preferir, você pode entrar em contato conosco pelo telefone 11 5555-0100.",
                "Pacote Indústria",
                MessageBoxButton.OK,
                MessageBoxImage.Asterisk
            );

            System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo("https://www.exemplo.example/contato") { UseShellExecute = true });
        }

        private void VersaoIndustria_Click(
            object sender,
            RoutedEventArgs e
        )
        {
            // The stored token is passed to the upgrade dialog, whose owner argument is the
            // application's main window rather than this window.
            new UpgradeView(_token).ShowDialog(Application.Current.MainWindow);
        }

        #endregion
    }
}
