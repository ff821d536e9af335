/*
 * Popup of sharing actions for a report: open or save it as an Excel file, copy it, send it by
 * email or share it through WhatsApp. The host supplies the content through dependency properties:
 * CreateExcelFile writes the workbook to a given path, CopiarConteudo copies the report,
 * NomeModulo names the file and the message, and VirtualDatabase supplies the date range and
 * filters placed in emails when ExibeFiltros is true. Each click handler sets Carregando while it
 * works, shows a message box on failure, and records a telemetry event in its finally block
 * whether or not the action succeeded.
 */
using Serilog;
using static ValraRen.Services.AzureServices;
using ValraRen.Storages;
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using ValraRen.Views.Janelas;
using ValraRen.Helpers.Extensions;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Services.MailService;
using ValraRen.Helpers;
using Cyreren.Helpers;

namespace ValraRen.Views.Controls.PopupCompartilhamento
{
    /// <summary>
    /// Lógica interna para PopupCompartilhamentoControl.xaml
    /// </summary>
    public partial class PopupCompartilhamentoControl : Popup, INotifyPropertyChanged

    {
        public static readonly DependencyProperty CreateExcelFileProperty =
            DependencyProperty.Register
            (
                nameof(CreateExcelFile),
                typeof(Func<string, Task>),
                typeof(PopupCompartilhamentoControl),
                new FrameworkPropertyMetadata(null)
            );

        public static readonly DependencyProperty CopiarConteudoProperty =
            DependencyProperty.Register
            (
                nameof(CopiarConteudo),
                typeof(Action),
                typeof(PopupCompartilhamentoControl),
                new FrameworkPropertyMetadata(null)
            );

        public static readonly DependencyProperty VirtualDatabaseProperty =
            DependencyProperty.Register
            (
                nameof(VirtualDatabase),
                typeof(Database),
                typeof(PopupCompartilhamentoControl),
                new FrameworkPropertyMetadata(null)
            );

        public static readonly DependencyProperty NomeModuloProperty =
            DependencyProperty.Register
            (
                nameof(NomeModulo),
                typeof(string),
                typeof(PopupCompartilhamentoControl),
                new FrameworkPropertyMetadata(null)
            );
        /// <summary>
        /// Set while an action runs and cleared each time the popup opens.
        /// </summary>
        public bool Carregando { get; private set; }
           
        /// <summary>
        /// Taken from the session user's export permission when the popup loads.
        /// </summary>
        public bool CompartilhamentoHabilitado { get; private set; }

        /// <summary>
        /// When true, emails carry the selected period and filters, and a VirtualDatabase is
        /// required.
        /// </summary>
        public bool ExibeFiltros { get; set; } = true;

        public event System.ComponentModel.PropertyChangedEventHandler? PropertyChanged;
       

        /// <summary>
        /// Arquivo xlsx, não nulo
        /// </summary>
        public Func<string, Task>? CreateExcelFile
        {
            get { return (Func<string, Task>?)this.GetValue(CreateExcelFileProperty); }
            set { base.SetValue(CreateExcelFileProperty, value); }
        }

        public Action? CopiarConteudo
        {
            get { return (Action?)this.GetValue(CopiarConteudoProperty); }
            set { base.SetValue(CopiarConteudoProperty, value); }
        }

        public Database? VirtualDatabase
        {
            get { return (Database?)this.GetValue(VirtualDatabaseProperty); }
            set { base.SetValue(VirtualDatabaseProperty, value); }
        }

        public string? NomeModulo
        {
            get { return (string?)this.GetValue(NomeModuloProperty); }
            set { base.SetValue(NomeModuloProperty, value); }
        }

        public PopupCompartilhamentoControl()
        {
            InitializeComponent();
        }

        private async void AbrirExcel_Click(object sender, RoutedEventArgs e)
        {
            Carregando = true;
            try
            {
                ArgumentNullException.ThrowIfNull(CreateExcelFile);

                // GetTempFileName creates an empty temporary file; appending .xlsx gives a new
                // path whose extension lets the shell choose the spreadsheet application.
                var arquivoTemporario = Path.GetTempFileName() + ".xlsx";

                await CreateExcelFile(arquivoTemporario);
                // UseShellExecute opens the file with the program associated with .xlsx instead of
                // trying to run it as an executable.
                Process.Start(new ProcessStartInfo(arquivoTemporario) { UseShellExecute = true });

                // The popup closes only on success; after an error it stays open so another option
                // can be tried.
                this.IsOpen = false;
            }
            catch (Exception ex)
            {
                Carregando = false;
                Log.Error(ex, "Erro ao abrir planilha Excel.");

                MessageBox.Show($"Não foi possível abrir a planilha Excel.\n\n" +
                    $"Detalhes: {ex.Message}", "Erro ao abrir planilha", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                TelemetriaStorage.RegistrarEvento("Compartilhamento: Abrir no Excel");
            }
        }

        private async void SalvarExcel_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                Carregando = true;
                // The module name becomes the suggested file name, for example "Estoque" gives
                // "Estoque.xlsx"; an empty name fails before the dialog opens.
                ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(NomeModulo);

                var saveFileDialog = new Microsoft.Win32.SaveFileDialog()
                {
                    FileName = NomeModulo + ".xlsx",
                    DefaultExt = ".xlsx",
                    Filter = "Planilha Excel|*.xlsx"
                };

                // Cancelling returns early, but the finally block still closes the popup and
                // records the telemetry event.
                if (saveFileDialog.ShowDialog() != true)
                    return;

                await CreateExcelFile!(saveFileDialog.FileName);

                Carregando = false;
                MessageBox.Show("Arquivo salvo com sucesso!", "Arquivo salvo", MessageBoxButton.OK, MessageBoxImage.Information);
            }
            catch (Exception ex)
            {
                Carregando = false;
                Log.Error(ex, "Erro ao salvar planilha Excel.");
                MessageBox.Show("Não foi possível salvar a planilha Excel.\n\n" +
                    $"Detalhes: {ex.Message}");
            }
            finally
            {
                this.IsOpen = false;
                TelemetriaStorage.RegistrarEvento("Compartilhamento: Salvar Excel");
            }
        }

        private void Popup_Opened(object sender, EventArgs e)
        {
            // The cancel path of SalvarExcel leaves Carregando true, so it is cleared here
            // whenever the popup opens.
            Carregando = false;
        }

        private void CopiarConteudo_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                ArgumentNullException.ThrowIfNull(CopiarConteudo);

                Carregando = true;
                // The copy runs synchronously within this handler, so the flag is set and cleared
                // in the same call.
                CopiarConteudo();
                Carregando = false;

                MessageBox.Show("O relatório foi copiado para a área de transferência.",
                    "Relatório copiado", MessageBoxButton.OK, MessageBoxImage.Information);
            }
            catch
            {
                // Failures are reported to the user but not logged; the finally block closes the
                // popup either way.
                Carregando = false;
                MessageBox.Show("Desculpe, não foi possível copiar o conteúdo.", "Erro", System.Windows.MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                this.IsOpen = false;
                TelemetriaStorage.RegistrarEvento("Compartilhamento: Copiar conteudo");
            }
        }

        private async void EnviarEmail_Click(object sender, RoutedEventArgs e)
        {
            // Picks the ReportMailSender constructor: with ExibeFiltros it adds the selected start
            // and end dates and the filters dictionary from VirtualDatabase, otherwise only the
            // module name and attachment path.
            ReportMailSender GetMailSender(string caminhoAnexo)
            {
                if (ExibeFiltros)
                {
                    if (VirtualDatabase == null)
                        throw new ArgumentNullException(nameof(VirtualDatabase));

                    return new ReportMailSender
                        (
                            NomeModulo,
                            caminhoAnexo,
                            VirtualDatabase.DataInicialSelecionada,
                            VirtualDatabase.DataFinalSelecionada,
                            VirtualDatabase.GetFiltrosDictionary()
                        );
                }
                else
                {
                    return new ReportMailSender
                        (
                            NomeModulo, 
                            caminhoAnexo
                        );
                }
            } 

            try
            {
                ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(CreateExcelFile, NomeModulo);

                // Checked up front, before the demonstration-mode check and before any file is
                // created, even though GetMailSender repeats the check.
                if (ExibeFiltros && VirtualDatabase == null)
                    throw new ArgumentNullException(nameof(VirtualDatabase));

                if (SessionSettings.EhDemonstracao)
                {
                    MessageBox.Show("O compartilhamento por email está disponível apenas na versão completa do Cyreren.\n\n" +
                        "Verifique sua licença de uso e tente novamente.", "Compartilhamento não disponível", System.Windows.MessageBoxButton.OK, MessageBoxImage.Warning);
                    return;
                }

                Carregando = true;

                // Same temporary-path pattern as AbrirExcel; the workbook is written first and its
                // path is handed to the sender as the attachment.
                var caminhoAnexo = Path.GetTempFileName() + ".xlsx";
                await CreateExcelFile!(caminhoAnexo);

                var mailSender = GetMailSender(caminhoAnexo);

                Carregando = false;
                // Carregando is cleared before the modal email window opens; this handler does not
                // close the popup.
                new frmEmail(mailSender).ShowDialog(Application.Current.MainWindow);
            }
            catch (Exception ex)
            {
                Carregando = false;
                Log.Error(ex, "[Envio de email]: Erro");
                MessageBox.Show("Desculpe, não foi possíve enviar seu email.\n\n" +
                    "Veifique sua conexão à internet e tente novamente.", "Erro", System.Windows.MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                TelemetriaStorage.RegistrarEvento("Compartilhamento: Enviar email");
            }
        }

        private void Popup_Loaded(object sender, RoutedEventArgs e)
        {
            // With no session user, sharing defaults to enabled.
            CompartilhamentoHabilitado = SessionSettings.Usuario?.PermiteExportar ?? true;
        }

        private async void Whatsapp_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                ArgumentNullException.ThrowIfNull(CreateExcelFile);

                // Demonstration mode is rejected before any file is generated or uploaded.
                if (SessionSettings.EhDemonstracao)
                {
                    MessageBox.Show("O compartilhamento por Whatsapp está disponível apenas na versão completa do Cyreren.\n\n" +
                        "Verifique sua licença de uso e tente novamente.", "Compartilhamento não disponível", System.Windows.MessageBoxButton.OK, MessageBoxImage.Warning);
                    return;
                }

                Carregando = true;

                var caminhoAnexo = Path.GetTempFileName() + ".xlsx";
                await CreateExcelFile(caminhoAnexo);

                // The upload uses a random GUID file name with .xlsx, so reports from different
                // shares do not collide; the returned value is the link put into the message.
                var url = await SendFileAsync(caminhoAnexo, Guid.NewGuid().ToString() + ".xlsx");

                // The message text is the module name, the link and a fixed footer, for example
                // "Estoque: <link>" followed by a blank line and the footer; opening the URL
                // through the shell hands it to the system's default handler.
                var urlWhatsApp = new UrlFactory(new Uri("https://api.whatsapp.com/send"));
                urlWhatsApp.AddParameter("text", $"{NomeModulo}: {url}" + "\n\nRelatório gerado pelo Cyreren BI");

                Process.Start(new ProcessStartInfo(urlWhatsApp.GetFullUrl().ToString()) { UseShellExecute = true });

                Carregando = false;
            }
            catch (Exception ex)
            {
                Carregando = false;
                Log.Error(ex, "[Compartilhamento por Whatsapp]: Erro");
                MessageBox.Show("Desculpe, não foi possível compartilhar por WhatsApp.\n\n" +
                    "Veifique sua conexão à internet e tente novamente.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                TelemetriaStorage.RegistrarEvento("Compartilhamento: Enviar por Whatsapp");
            }
        }

        
    }
}
