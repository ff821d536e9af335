/*
 * Runs the import of sales into the chosen database and opens the other screens. Window_Loaded
 * restores the saved choices, and SalvaPreferencias writes them back just before each import.
 * GetStringConexaoBanco is the shared check that the chosen database file exists; the import and
 * AbreComBanco call it first and show its exception as a warning. An import builds its options
 * from the window's fields and the stored import settings, then runs ImportarVendasAsync on a
 * background task. Importando blocks closing the window, and _cancelamento lets the Cancel button
 * stop the running import.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using Microsoft.Win32;
using Cyreren.Core.Extensions;
using Cyreren.Core.Licenciamento;
using Cyreren.Core.Model;
using Cyreren.Core.Seguranca;
using Cyreren.Integrador.Exceptions;
using Cyreren.Integrador.Helpers.Extensions;
using Cyreren.Integrador.Model;
using Cyreren.Integrador.Model.FonteDados;
using Cyreren.Integrador.Services;
using Cyreren.Integrador.Views.ConfigurarImportacao;
using Serilog;

namespace Cyreren.Integrador.Views
{
    /// <summary>
    /// Main window, opened after the administrator login: the database and the sales file (or
    /// query), the import options and the import with its progress; from here every other screen
    /// opens. The History and Users tabs hold UC_Historico and UC_Usuarios.
    /// </summary>
    public partial class frmPrincipal : Window, INotifyPropertyChanged
    {
        private readonly Licenca _licenca;
        private readonly Usuario _usuario;
        private readonly ClienteCRM _cliente;
        private readonly string _token;
        /// <summary>
        /// A new source is made for each import; it is null until the first import, and
        /// BotaoCancelar cancels the latest one.
        /// </summary>
        private CancellationTokenSource _cancelamento;

        public frmPrincipal(Licenca licenca, Usuario usuario, ClienteCRM cliente, string token)
        {
            _licenca = licenca ?? throw new ArgumentNullException(nameof(licenca));
            _usuario = usuario ?? throw new ArgumentNullException(nameof(usuario));
            _cliente = cliente ?? throw new ArgumentNullException(nameof(cliente));
            _token = token;

            // Filled before InitializeComponent; the property is get-only and raises no change, so
            // bindings read it once.
            TiposBancos = frmAgendamento.GetTiposBancos();

            InitializeComponent();
        }

        #region Propriedades

        public string CaminhoBanco { get; set; }

        public string CaminhoArquivoVendas { get; set; }

        /// <summary>
        /// The extension test ignores case, so "mes.SQL" is a query run over StringConexao with
        /// TipoBanco, while "vendas.csv" or an empty path is read as a file.
        /// </summary>
        public bool EhQuery => !string.IsNullOrWhiteSpace(CaminhoArquivoVendas)
            && Path.GetExtension(CaminhoArquivoVendas).Equals(".sql", StringComparison.OrdinalIgnoreCase);

        public List<TipoBancoNome> TiposBancos { get; }

        public eTipoDatabase TipoBanco { get; set; } = eTipoDatabase.SQLServer;

        public string StringConexao { get; set; }

        public bool ApagaVendas { get; set; }

        public bool AdicionaDataExistente { get; set; }

        public bool EnviaNuvem { get; set; }

        public bool EnviaMobile { get; set; }

        /// <summary>
        /// True from just before the background import until its finally block; Window_Closing
        /// depends on it.
        /// </summary>
        public bool Importando { get; private set; }

        public double Progresso { get; private set; }

        public string Status { get; private set; }

        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // Only five choices are restored here, matching what SalvaPreferencias writes;
            // AdicionaDataExistente, TipoBanco and StringConexao start from their defaults in each
            // session.
            var preferencias = PreferenciasServices.GetPreferencias();
            CaminhoBanco = preferencias.BancoCyreren;
            CaminhoArquivoVendas = preferencias.ArquivoVendas;
            ApagaVendas = preferencias.ApagaVendas;
            EnviaNuvem = preferencias.EnviaNuvem;
            EnviaMobile = preferencias.EnviaMobile;

            Title = $"Cyreren Integrador - {_cliente.RazaoSocial} ({_usuario.Email})";

            Historico.Carrega();
            // GetStringConexaoBanco is passed as a delegate, so the Users tab gets the database
            // chosen at the moment it calls, not the one chosen at load.
            Usuarios.Inicializa(_cliente, _licenca, _token, GetStringConexaoBanco);

            Log.Information("[Tela principal]: Iniciada");
        }

        private void Window_Closing(object sender, CancelEventArgs e)
        {
            if (!Importando)
                return;

            MessageBox.Show(this, "Aguarde o fim da importação, ou cancele-a, antes de fechar o Cyreren Integrador.", "Importação em andamento",
                MessageBoxButton.OK, MessageBoxImage.Information);
            // Cancelling the event keeps the window open while the import runs.
            e.Cancel = true;
        }

        #region Arquivos

        private void BotaoBanco_Click(object sender, RoutedEventArgs e)
        {
            var dialogo = new OpenFileDialog { Filter = "Banco de dados Cyreren (*.db)|*.db", Title = "Abrir banco de dados" };
            if (dialogo.ShowDialog(this) == true)
                CaminhoBanco = dialogo.FileName;
        }

        private void BotaoNovoBanco_Click(object sender, RoutedEventArgs e)
        {
            // OverwritePrompt is off because an existing file may be chosen; CaminhoBanco changes
            // only if CriaBancoSeNaoExistir returns without an exception.
            var dialogo = new SaveFileDialog { Filter = "Banco de dados Cyreren (*.db)|*.db", Title = "Criar banco de dados", OverwritePrompt = false };
            if (dialogo.ShowDialog(this) != true)
                return;

            try
            {
                BancoServices.CriaBancoSeNaoExistir(dialogo.FileName, _licenca.Chave);
                CaminhoBanco = dialogo.FileName;
                Log.Information("[Novo banco]: {Banco}", dialogo.FileName);
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Novo banco]: Erro");
                MessageBox.Show(this, "Não foi possível criar o banco de dados.\n\nDetalhes: " + ex.Message, "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void BotaoArquivoVendas_Click(object sender, RoutedEventArgs e)
        {
            var dialogo = new OpenFileDialog
            {
                Filter = "Arquivos de dados (*.csv *.sql *.txt *.xls *.xlsx) | *.csv;*.sql;*.txt;*.xls;*.xlsx",
                Title = "Selecionar arquivo de vendas"
            };
            if (dialogo.ShowDialog(this) == true)
                CaminhoArquivoVendas = dialogo.FileName;
        }

        /// <summary>
        /// The connection string of the chosen database, opened with the licence's password.
        /// </summary>
        private string GetStringConexaoBanco()
        {
            // An empty path and a path to a deleted file both throw here; the message is written
            // for the user, because callers show ex.Message as a warning.
            if (string.IsNullOrWhiteSpace(CaminhoBanco) || !File.Exists(CaminhoBanco))
                throw new ArgumentException("Selecione um banco de dados existente.");

            return new BancoSQLite(CaminhoBanco, _licenca.Chave).StringConexao;
        }

        private FonteDados GetFonteDados()
        {
            // Any exception from the factory reaches the caller's catch block, where it is shown
            // as a warning.
            return EhQuery
                ? FonteDadosFactory.GetFonteDadosFromQuery(StringConexao, CaminhoArquivoVendas, TipoBanco)
                : FonteDadosFactory.GetFonteDadosFromArquivo(CaminhoArquivoVendas);
        }

        private void SalvaPreferencias()
        {
            // The stored preferences are read first, so values this window does not set, such as
            // Importacao, survive the save.
            var preferencias = PreferenciasServices.GetPreferencias();
            preferencias.BancoCyreren = CaminhoBanco;
            preferencias.ArquivoVendas = CaminhoArquivoVendas;
            preferencias.ApagaVendas = ApagaVendas;
            preferencias.EnviaNuvem = EnviaNuvem;
            preferencias.EnviaMobile = EnviaMobile;
            PreferenciasServices.SavePreferencias(preferencias);
        }

        #endregion

        #region Importação

        private async void BotaoImportar_Click(object sender, RoutedEventArgs e)
        {
            // This label names the operation in both the telemetry event and the history entries.
            var operacao = ApagaVendas ? "Substituir vendas" : "Adicionar vendas";
            FonteDados fonteDados;

            try
            {
                // Called only for its check, and its result is discarded. Preferences are saved
                // only after the database and the data source both succeed.
                GetStringConexaoBanco();
                fonteDados = GetFonteDados();
                SalvaPreferencias();
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, ex.Message, "Importar vendas", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            // This confirmation comes after the save, so answering No still keeps the new choices.
            if (ApagaVendas && MessageBox.Show(this, "Todas as vendas do banco de dados serão apagadas antes da importação.\n\nDeseja continuar?",
                    "Substituir vendas", MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
                return;

            // These import settings come from the preferences saved just above.
            var importacao = PreferenciasServices.GetPreferencias().Importacao;
            var options = new ImportarVendasOptions
            {
                ApagarVendasExistentes = ApagaVendas,
                EnviarParaANuvem = EnviaNuvem,
                EnviarParaMobile = EnviaMobile,
                AdicionaDataExistente = AdicionaDataExistente,
                // A query's first row holds its column names.
                PossuiCabecalho = EhQuery || importacao.PossuiCabecalho,
                SeparadorDecimal = importacao.SeparadorDecimal,
                Normaliza = importacao.Normalizar,
                Automatico = false,
            };
            // Progress<T> posts to the UI thread it was created on, so the background import can
            // update these bound properties.
            var progresso = new Progress<ProgressoIntegracao>(p =>
            {
                Progresso = p.Progresso;
                Status = p.StatusIntegracao.GetDescription();
            });

            Importando = true;
            _cancelamento = new CancellationTokenSource();
            // A local copy is taken so the import and the history entries use the path from when
            // the import started, even if CaminhoBanco changes meanwhile.
            var caminhoBanco = CaminhoBanco;

            try
            {
                TelemetriaStorage.RegistrarEvento(operacao);

                // Task.Run keeps the window responsive, and the await returns to the UI thread for
                // the message boxes.
                var resultado = await Task.Run(() => IntegracaoServices.ImportarVendasAsync(fonteDados, caminhoBanco, _licenca.Chave, _token,
                    options, progresso, _cancelamento.Token));

                Status = "Importação concluída";
                MessageBox.Show(this, GetMensagemSucesso(resultado, options), "Importação concluída", MessageBoxButton.OK, MessageBoxImage.Information);
            }
            catch (ValidacaoArquivoImportacaoException ex)
            {
                Status = "Arquivo com erros";
                // The history entry carries the validation errors, and frmErros then lists them in
                // a dialog.
                ExecucaoAutomatica.Registra(() => HistoricoServices.IncluiHistoricoErroValidacao(caminhoBanco, operacao, fonteDados.Caminho, false, ex.Erros));
                MessageBox.Show(this, $"O arquivo de vendas tem {ex.Erros.Count} erro(s) e nada foi importado.", "Arquivo com erros", MessageBoxButton.OK, MessageBoxImage.Warning);
                new frmErros(ex.Erros).ShowDialog(this);
            }
            catch (OperationCanceledException)
            {
                // A cancelled import only updates the status and the log; no history entry is
                // written.
                Status = "Importação cancelada";
                Log.Information("[Importar vendas]: Cancelado pelo usuário");
            }
            catch (Exception ex)
            {
                Status = "Erro na importação";
                Log.Error(ex, "[Importar vendas]: Erro");
                ExecucaoAutomatica.Registra(() => HistoricoServices.IncluiHistoricoErroGenerico(caminhoBanco, operacao, fonteDados.Caminho, false, ex.Message));
                MessageBox.Show(this, "Desculpe, não foi possível importar as vendas.\n\nDetalhes: " + ex.Message, "Erro na importação", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                // Runs on every outcome; reloading Historico shows any entry just added.
                Importando = false;
                Progresso = 0;
                Historico.Carrega();
            }
        }

        /// <summary>
        /// A failed send does not fail the import; for example, with EnviaNuvem on, Cloud not
        /// Sincronizado and EnviaMobile off, only the cloud line is appended.
        /// </summary>
        private static string GetMensagemSucesso(ImportarVendasResultado resultado, ImportarVendasOptions options)
        {
            var mensagem = "Vendas importadas com sucesso!";

            if (options.EnviarParaANuvem && resultado.Cloud != eSincronizacaoBanco.Sincronizado)
                mensagem += "\n\nNão foi possível enviar o banco de dados para a nuvem.";

            if (options.EnviarParaMobile && resultado.Mobile != eSincronizacaoBanco.Sincronizado)
                mensagem += "\n\nNão foi possível enviar o banco de dados para o aplicativo mobile.";

            return mensagem;
        }

        private void BotaoCancelar_Click(object sender, RoutedEventArgs e)
        {
            // The null check covers a click before any import has started.
            _cancelamento?.Cancel();
        }

        #endregion

        #region Outras telas

        /// <summary>
        /// Opens a screen that needs the chosen database; a missing database is reported instead.
        /// </summary>
        private void AbreComBanco(Func<string, Window> criaTela)
        {
            Window tela;
            try
            {
                // The factory runs inside the try, so a missing database and an exception raised
                // while building the screen both become this warning; ShowDialog is outside it.
                tela = criaTela(GetStringConexaoBanco());
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            tela.ShowDialog(this);
        }

        private void BotaoConfigurarImportacao_Click(object sender, RoutedEventArgs e)
        {
            AbreComBanco(stringConexao => new ConfigurarImportacaoView(GetFonteDados(), stringConexao));
        }

        private void BotaoAgendar_Click(object sender, RoutedEventArgs e)
        {
            // The current values go straight to the scheduling window, without the database check
            // of AbreComBanco.
            new frmAgendamento(ApagaVendas, CaminhoBanco, CaminhoArquivoVendas, EnviaNuvem, StringConexao, TipoBanco, _usuario.Email).ShowDialog(this);
        }

        private void BotaoExcluirPeriodo_Click(object sender, RoutedEventArgs e)
        {
            // The connection string is ignored; the window gets a BancoSQLite built from
            // CaminhoBanco and the licence key, though AbreComBanco still checks that the file
            // exists.
            AbreComBanco(_ => new frmExcluirPeriodo(new BancoSQLite(CaminhoBanco, _licenca.Chave), CaminhoBanco));
            // Runs after the modal dialog closes, or after the warning, so the history is
            // refreshed either way.
            Historico.Carrega();
        }

        private void BotaoGeolocalizacao_Click(object sender, RoutedEventArgs e)
        {
            // The licence key is passed along with the connection string.
            AbreComBanco(stringConexao => new frmGeolocalizacao(stringConexao, _licenca.Chave));
        }

        private void BotaoConfiguracoes_Click(object sender, RoutedEventArgs e)
        {
            // Opens without a database, so AbreComBanco is not used here.
            new frmConfiguracoes(_cliente, _usuario, _token).ShowDialog(this);
        }

        #endregion
    }
}
