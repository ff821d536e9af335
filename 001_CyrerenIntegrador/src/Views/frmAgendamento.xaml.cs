/*
 * Schedules an automatic import, or copies the equivalent command line. The user picks a Cyreren
 * .db database, a data file, options, an alert email and a time. A data file ending in .sql
 * switches the form into query mode, which also needs a connection string and a database type.
 * Both buttons run the same validation first. They then build the same Integrador.exe argument
 * string, either registering it as a Windows scheduled task or putting the quoted command on the
 * clipboard. Every property raises PropertyChanged so the XAML bindings track edits.
 */
using Microsoft.Win32;
using Cyreren.Integrador.Helpers.Extensions;
using Cyreren.Integrador.Model;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.IO;
using Cyreren.Integrador.Helpers;

namespace Cyreren.Integrador.Views
{
    public partial class frmAgendamento : Window, INotifyPropertyChanged
    {
        #region Properties

        private string _caminhoBanco;
        private string _caminhoArquivoVendas;
        private bool _excluirVendas;
        private bool _enviarNuvem;
        /// <summary>
        /// Hour and minute are kept as text for the bindings and are only parsed when the task is
        /// created.
        /// </summary>
        private string _horas = "00";
        private string _minutos = "00";
        private string _emailLog;
        private string _stringConexao;
        private List<TipoBancoNome> _tiposBancos;
        private eTipoDatabase _tipoBanco;

        public string CaminhoBanco
        {
            get => _caminhoBanco;
            set
            {
                if (string.Equals(_caminhoBanco, value, StringComparison.Ordinal))
                    return;

                _caminhoBanco = value;

                this.OnPropertyChanged(nameof(CaminhoBanco));
            }
        }

        public string CaminhoArquivoVendas
        {
            get => _caminhoArquivoVendas;
            set
            {
                if (string.Equals(_caminhoArquivoVendas, value, StringComparison.Ordinal))
                    return;

                _caminhoArquivoVendas = value;

                // EhQuery is computed from this path, so bindings on it are notified here too,
                // before the path's own notification.
                this.OnPropertyChanged(nameof(EhQuery));
                this.OnPropertyChanged(nameof(CaminhoArquivoVendas));
            }
        }

        public bool ExcluirVendas
        {
            get => _excluirVendas;
            set
            {
                if (_excluirVendas == value)
                    return;

                _excluirVendas = value;

                this.OnPropertyChanged(nameof(ExcluirVendas));
            }
        }

        public bool EnviarNuvem
        {
            get => _enviarNuvem;
            set
            {
                if (_enviarNuvem == value)
                    return;

                _enviarNuvem = value;

                this.OnPropertyChanged(nameof(EnviarNuvem));
            }
        }

        public string Horas
        {
            get => _horas;
            set
            {
                if (string.Equals(_horas, value, StringComparison.Ordinal))
                    return;

                _horas = value;

                this.OnPropertyChanged(nameof(Horas));
            }
        }

        public string Minutos
        {
            get => _minutos;
            set
            {
                if (string.Equals(_minutos, value, StringComparison.Ordinal))
                    return;

                _minutos = value;

                this.OnPropertyChanged(nameof(Minutos));
            }
        }

        public string EmailLog
        {
            get => _emailLog;
            set
            {
                if (string.Equals(_emailLog, value, StringComparison.Ordinal))
                    return;

                _emailLog = value;

                this.OnPropertyChanged(nameof(EmailLog));
            }
        }

        public string StringConexao
        {
            get => _stringConexao;
            set
            {
                if (string.Equals(_stringConexao, value, StringComparison.Ordinal))
                    return;

                _stringConexao = value;

                this.OnPropertyChanged(nameof(StringConexao));
            }
        }

        public List<TipoBancoNome> TiposBancos
        {
            get => _tiposBancos;
            set
            {
                if (Equals(_tiposBancos, value))
                    return;

                _tiposBancos = value;

                this.OnPropertyChanged(nameof(TiposBancos));
            }
        }

        public eTipoDatabase TipoBanco
        {
            get => _tipoBanco;
            set
            {
                if (_tipoBanco == value)
                    return;

                _tipoBanco = value;

                this.OnPropertyChanged(nameof(TipoBanco));
            }
        }

        /// <summary>
        /// True only for a non-blank path whose extension is .sql in any case: "C:\v.SQL" gives
        /// query mode, while "vendas.csv" or a blank path gives file mode.
        /// </summary>
        public bool EhQuery => !string.IsNullOrWhiteSpace(CaminhoArquivoVendas)
            && (Path.GetExtension(CaminhoArquivoVendas).Equals(".sql", StringComparison.OrdinalIgnoreCase));

        #endregion

        #region Metodos

        /// <summary>
        /// The values arrive from the caller and go through the setters, so notifications fire even
        /// before the window is shown.
        /// </summary>
        public frmAgendamento(bool excluirVendas, string caminhoBanco, string caminhoArquivoEntrada, bool enviarNuvem, string stringConexao,
            eTipoDatabase tipoBanco, string emailUsuarioLogado)
        {
            InitializeComponent();

            ExcluirVendas = excluirVendas;
            CaminhoBanco = caminhoBanco;
            CaminhoArquivoVendas = caminhoArquivoEntrada;
            EnviarNuvem = enviarNuvem;
            this.StringConexao = stringConexao;
            this.TipoBanco = tipoBanco;
            this.EmailLog = emailUsuarioLogado;
        }

        #endregion

        #region Eventos

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // The list is filled at load time rather than in the constructor, so it is assigned
            // once the window exists.
            this.CarregaTiposBancos();
        }

        /// <summary>
        /// Sorted by display name for the combo box. The XAML binds TipoBanco as the selected value, so
        /// the order does not affect TipoBanco.
        /// </summary>
        private void CarregaTiposBancos()
        {
            this.TiposBancos = GetTiposBancos();
        }

        /// <summary>The database types a query import can read from (also the main window's list).</summary>
        internal static List<TipoBancoNome> GetTiposBancos()
        {
            // Builds a new list on each call with nine entries, ordered by Nome under the default
            // string comparison, so callers can change their copy freely.
            return new List<TipoBancoNome>
            {
                new TipoBancoNome(eTipoDatabase.Access, "Microsoft Access"),
                new TipoBancoNome(eTipoDatabase.DB2, "DB2"),
                new TipoBancoNome(eTipoDatabase.Firebird, "Firebird"),
                new TipoBancoNome(eTipoDatabase.MySql, "MySQL"),
                new TipoBancoNome(eTipoDatabase.Oracle, "Oracle"),
                new TipoBancoNome(eTipoDatabase.PostgreSql, "PostgreSql"),
                new TipoBancoNome(eTipoDatabase.Sqlite, "Sqlite"),
                new TipoBancoNome(eTipoDatabase.SQLServer, "Microsoft SQL Server"),
                new TipoBancoNome(eTipoDatabase.ODBC, "ODBC"),
            }.OrderBy(x => x.Nome).ToList();
        }

        private void BtnCriarTarefa_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                // Throws with a user-facing message on the first failed check; the catch below
                // shows it and no task is created.
                ValidaIntegracaoAutomatica();

                // The date part is fixed and only the hour and minute vary. Non-numeric text makes
                // Convert.ToInt32 throw, and values outside 0–23 or 0–59 make DateTime throw, so
                // both cases end in the message box.
                var time = new DateTime(2000, 1, 1, Convert.ToInt32(this.Horas), Convert.ToInt32(this.Minutos), 0);

                // Takes the directory of the running assembly from its CodeBase and strips a
                // leading file:\ prefix, then appends Integrador.exe.
                var pathArquivoExe = $"{Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase).Replace(@"file:\", "")}\\Integrador.exe";

                var task = new AgendamentoWindows(time, "Cyreren - Integração automática", "Executa a integração de dados de seu ERP com o Cyreren.",
                    pathArquivoExe, this.GetParametros());
                task.Salvar();

                var sucesso = new frmAgendamentoSucesso(time, Path.GetFileName(this.CaminhoArquivoVendas));
                // Modal, so this window closes only after the user dismisses the confirmation.
                sucesso.ShowDialog();

                this.Close();
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Não foi possível criar o agendamento", MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }
        }

        private string GetParametros()
        {
            // The two local builders differ only in the verb and the source arguments. The flags
            // that follow are appended in the same order in both.
            string GetParametrosArquivo()
            {
                // Example: database C:\a.db, file C:\v.csv, ExcluirVendas on, blank email gives
                // importar-arquivo -banco "C:\a.db" -vendas "C:\v.csv" -apagar.
                var parametro = $@"importar-arquivo -banco ""{this.CaminhoBanco}"" -vendas ""{this.CaminhoArquivoVendas}""";

                if (this.ExcluirVendas)
                    parametro += " -apagar";

                if (this.EnviarNuvem)
                    parametro += " -cloud";

                if (!string.IsNullOrWhiteSpace(this.EmailLog))
                    parametro += $@" -email-log ""{this.EmailLog}""";

                return parametro;
            }

            string GetParametrosQuery()
            {
                // The database type is passed as the enum's integer value, not its name.
                var parametro = $@"importar-query -banco ""{this.CaminhoBanco}"" -query ""{this.CaminhoArquivoVendas}"" -string-conexao ""{this.StringConexao}""" +
                    $" -tipo-banco {(int)this.TipoBanco}";

                if (this.ExcluirVendas)
                    parametro += " -apagar";

                if (this.EnviarNuvem)
                    parametro += " -cloud";

                if (!string.IsNullOrWhiteSpace(this.EmailLog))
                    parametro += $@" -email-log ""{this.EmailLog}""";

                return parametro;
            }

            // The mode is chosen only by the .sql extension of CaminhoArquivoVendas.
            if (this.EhQuery)
                return GetParametrosQuery();

            return GetParametrosArquivo();
        }

        private void BtnBanco_Click(object sender, RoutedEventArgs e)
        {
            var openFileDialog = new OpenFileDialog
            {
                Filter = $"Banco de dados Cyreren (*.db)|*.db",
                Title = "Abrir banco de dados"
            };
            // The dialog result is not checked; a cancelled dialog leaves FileName empty, so the
            // current path is kept.
            openFileDialog.ShowDialog();

            if (!string.IsNullOrEmpty(openFileDialog.FileName))
                this.CaminhoBanco = openFileDialog.FileName;
        }

        private void BtnArquivoVendas_Click(object sender, RoutedEventArgs e)
        {
            var openFileDialog = new OpenFileDialog
            {
                Filter = $"Arquivos de dados (*.csv *.sql *.txt *.xls *.xlsx) | *.csv;*.sql;*.txt;*.xls;*.xlsx",
                Title = "Selecionar arquivo de vendas"
            };
            openFileDialog.ShowDialog();

            if (!string.IsNullOrEmpty(openFileDialog.FileName))
                this.CaminhoArquivoVendas = openFileDialog.FileName;
        }

        private void CopiarComando_Click(object sender, RoutedEventArgs e)
        {
            try
            {
                this.ValidaIntegracaoAutomatica();

                var pathArquivoExe = $"{Path.GetDirectoryName(Assembly.GetExecutingAssembly().GetName().CodeBase).Replace(@"file:\", "")}\\Integrador.exe";

                var parametros = this.GetParametros();

                // The executable path is wrapped in quotes so a directory with spaces stays one
                // argument.
                Clipboard.SetText($"\"{pathArquivoExe}\" {parametros}");

                MessageBox.Show("O comando para iniciar o Cyreren Integrador de forma automática foi copiado com sucesso para sua área de transferência!",
                                "Copiado com sucesso", MessageBoxButton.OK, MessageBoxImage.Information);
            }
            catch (Exception ex)
            {
                MessageBox.Show(ex.Message, "Não foi possível copiar o comando.", MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }
        }

        /// <summary>
        /// Checks run in this order and only the first failure is reported. The connection string
        /// is required only in query mode, while the email is required in both modes.
        /// </summary>
        private void ValidaIntegracaoAutomatica()
        {
            if (!File.Exists(this.CaminhoBanco))
                throw new Exception("Selecione um banco de dados existente.");
            if (!File.Exists(this.CaminhoArquivoVendas))
                throw new Exception("Selecione um arquivo de dados.");
            else if (string.IsNullOrWhiteSpace(this.EmailLog))
                throw new Exception("Informe um email para o envio de alertas de erros.");
            else if (!this.EmailLog.IsValidEmail())
                throw new Exception("Digite um email válido.");
            else if (this.EhQuery && string.IsNullOrWhiteSpace(this.StringConexao))
                throw new Exception("String de conexão obrigatória");
        }


        #endregion

        #region INotifyPropertyChanged

        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        #endregion
    }
}
