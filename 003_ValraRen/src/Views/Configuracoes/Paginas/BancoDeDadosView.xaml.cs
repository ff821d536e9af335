/*
 * Settings page for the database that exposes its state as dependency properties, so the hosting
 * view can bind and set them. These properties cover the file path, the database type, license
 * validity, the cloud refresh time and whether the cloud option is enabled. The locate button
 * opens a file dialog, and only a confirmed choice writes the selected path into CaminhoBanco.
 * From there the path reaches the outside only through whatever binding targets that property. The
 * license button takes no action of its own; it raises IrParaAbaLicenca and leaves the response to
 * subscribers.
 */
using ValraRen.Helpers;
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Configuracoes.Paginas
{
    /// <summary>
    /// Interaction logic for BancoDeDadosView.xaml
    /// </summary>
    public partial class BancoDeDadosView : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Carries no data; subscribers only learn that the license button was clicked.
        /// </summary>
        public event EventHandler IrParaAbaLicenca;

        #region [ Dependency properties ]

        #region BancoCaminho
        /// <summary>
        /// Registered with an empty-string default, so reads return "" rather than null until
        /// something assigns a value.
        /// </summary>
        public static readonly DependencyProperty CaminhoBancoProperty =
            DependencyProperty.Register(
                nameof(CaminhoBanco),
                typeof(string),
                typeof(BancoDeDadosView),
                new FrameworkPropertyMetadata(string.Empty));
        public string CaminhoBanco
        {
            get => (string)GetValue(CaminhoBancoProperty);
            set => SetValue(CaminhoBancoProperty, value);
        }
        #endregion

        #region BancoTipo
        /// <summary>
        /// Defaults to default(eTipoBanco), the enum's zero value, until a value is set or bound.
        /// </summary>
        public static readonly DependencyProperty TipoBancoProperty =
            DependencyProperty.Register(
                nameof(TipoBanco),
                typeof(eTipoBanco),
                typeof(BancoDeDadosView),
                new FrameworkPropertyMetadata(default(eTipoBanco)));
        public eTipoBanco TipoBanco
        {
            get => (eTipoBanco)GetValue(TipoBancoProperty);
            set => SetValue(TipoBancoProperty, value);
        }
        #endregion

        #region LicencaValida
        public static readonly DependencyProperty LicencaValidaProperty =
            DependencyProperty.Register(
                nameof(LicencaValida),
                typeof(bool),
                typeof(BancoDeDadosView),
                new FrameworkPropertyMetadata(default(bool)));
        public bool LicencaValida
        {
            get => (bool)GetValue(LicencaValidaProperty);
            set => SetValue(LicencaValidaProperty, value);
        }
        #endregion

        #region AtualizacaoBancoTempo
        /// <summary>
        /// Held as a string rather than a time type, so any formatting must be done before the
        /// value is assigned; it defaults to empty.
        /// </summary>
        public static readonly DependencyProperty TempoAtualizacaoBancoNuvemProperty =
            DependencyProperty.Register(
                nameof(TempoAtualizacaoBancoNuvem),
                typeof(string),
                typeof(BancoDeDadosView),
                new FrameworkPropertyMetadata(string.Empty));
        public string TempoAtualizacaoBancoNuvem
        {
            get => (string)GetValue(TempoAtualizacaoBancoNuvemProperty);
            set => SetValue(TempoAtualizacaoBancoNuvemProperty, value);
        }
        #endregion

        #region BancoNuvemHabilitado
        public static readonly DependencyProperty BancoNuvemHabilitadoProperty =
            DependencyProperty.Register(
                nameof(BancoNuvemHabilitado),
                typeof(bool),
                typeof(BancoDeDadosView),
                new FrameworkPropertyMetadata(false));
        public bool BancoNuvemHabilitado
        {
            get => (bool)GetValue(BancoNuvemHabilitadoProperty);
            set => SetValue(BancoNuvemHabilitadoProperty, value);
        }
        #endregion

        #endregion

        #region [ INotifyPropertyChanged implementation ]

        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged([CallerMemberName] string propertyName = null) => OnPropertyChanged(new PropertyChangedEventArgs(propertyName));

        protected virtual void OnPropertyChanged(PropertyChangedEventArgs eventArgs) => PropertyChanged?.Invoke(this, eventArgs);

        #endregion

        public BancoDeDadosView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// The try covers creating and showing the dialog. Any exception there is logged and
        /// reported, and CaminhoBanco keeps its previous value.
        /// </summary>
        private void btnLocalizarBanco_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Serilog.Log.Information("[Configurações]: Localizando banco de dados...");
                var fd = DialogGenerator.GetOpenFileDialog("db", "Banco de dados Cyreren BI");
                bool? result = fd.ShowDialog();

                // ShowDialog returns bool?, so comparing with true treats both false (cancelled)
                // and null as no selection and leaves the path unchanged.
                if (result == true)
                {
                    // Writing the dependency property is the only way the chosen path leaves this
                    // control, through any two-way binding on CaminhoBanco.
                    CaminhoBanco = fd.FileName;
                }


            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Configurações]: Erro ao localizar banco de dados");
                MessageBox.Show("Desculpe, ocorreu um erro ao localizar o banco de dados", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void Banco_SelecionarLicenca_Click(object sender, RoutedEventArgs e)
        {
            // The null-conditional invoke makes the click a no-op when nothing has subscribed.
            IrParaAbaLicenca?.Invoke(this, EventArgs.Empty);
        }
    }
}
