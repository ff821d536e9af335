/*
 * A control that queries usage statistics per user for a date range and shows them in a grid, with
 * an option to export the grid to Excel. The constructor stores the access token and sets the
 * default range. The Loaded and refresh handlers both go through LoadEstatisticas, which reads the
 * current dates, so a changed range applies on the next refresh. Carregando is set to true while a
 * query or export runs and is reset on both success and error paths. The ColunaTotal fields
 * describe the grid's columns by header text, style and highlight color.
 */
using Cyreren.Core.Helpers;
using Cyreren.Integrador.Helpers;
using Cyreren.Integrador.Helpers.Extensions;
using Cyreren.Integrador.Model;
using Cyreren.Integrador.Services;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;

namespace Cyreren.Integrador.Views.Usuarios
{
    public partial class EstatisticasView : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Fixed at construction and sent with every statistics query.
        /// </summary>
        private readonly string _token;

        public event PropertyChangedEventHandler PropertyChanged;

        #region Propriedades


        /// <summary>
        /// Replaced as a whole on each successful load, and the Excel export reads whatever list is
        /// current.
        /// </summary>
        private List<EstatisticaListaItem> _estatisticas;
        public List<EstatisticaListaItem> Estatisticas
        {
            get { return _estatisticas; }
            private set
            {
                if (Equals(_estatisticas, value))
                    return;
                _estatisticas = value;
            }
        }

        private DateTime _dataInicial;
        public DateTime DataInicial
        {
            get { return _dataInicial; }
            set
            {
                if (Equals(_dataInicial, value))
                    return;
                _dataInicial = value;
            }
        }

        /// <summary>
        /// Starts at tomorrow's midnight rather than today's, so the range ends after all of today.
        /// </summary>
        private DateTime _dataFinal;
        public DateTime DataFinal
        {
            get { return _dataFinal; }
            set
            {
                if (Equals(_dataFinal, value))
                    return;
                _dataFinal = value;
            }
        }

        /// <summary>
        /// Only this class sets it, and each path that sets it to true also sets it back to false,
        /// including the catch blocks.
        /// </summary>
        private bool _carregando;
        public bool Carregando
        {
            get { return _carregando; }
            private set
            {
                if (_carregando == value)
                    return;
                _carregando = value;
            }
        }

        /// <summary>
        /// Text columns use eEstiloTotalColuna.Texto and counts use Numerico; the second argument
        /// is empty for every column here.
        /// </summary>
        private ColunaTotal _colunaNome = new ColunaTotal("Nome", "", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
        public ColunaTotal ColunaNome
        {
            get { return _colunaNome; }
            set
            {
                if (Equals(_colunaNome, value))
                    return;
                _colunaNome = value;
            }
        }

        private ColunaTotal _colunaEmail = new ColunaTotal("Email", "", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
        public ColunaTotal ColunaEmail
        {
            get { return _colunaEmail; }
            set
            {
                if (Equals(_colunaEmail, value))
                    return;
                _colunaEmail = value;
            }
        }

        private ColunaTotal _colunaCargo = new ColunaTotal("Cargo", "", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
        public ColunaTotal ColunaCargo
        {
            get { return _colunaCargo; }
            set
            {
                if (Equals(_colunaCargo, value))
                    return;
                _colunaCargo = value;
            }
        }

        private ColunaTotal _colunaUltimoAcesso = new ColunaTotal("Último acesso", "", eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
        public ColunaTotal ColunaUltimoAcesso
        {
            get { return _colunaUltimoAcesso; }
            set
            {
                if (Equals(_colunaUltimoAcesso, value))
                    return;
                _colunaUltimoAcesso = value;
            }
        }

        /// <summary>
        /// The last-access date is numeric in style, but its description is text, and both use the
        /// Valor highlight.
        /// </summary>
        private ColunaTotal _colunaUltimoAcessoDescricao = new ColunaTotal("Descrição último acesso", "", eEstiloTotalColuna.Texto, eCorDestaque.Valor);
        public ColunaTotal ColunaUltimoAcessoDescricao
        {
            get { return _colunaUltimoAcessoDescricao; }
            set
            {
                if (Equals(_colunaUltimoAcessoDescricao, value))
                    return;
                _colunaUltimoAcessoDescricao = value;
            }
        }

        private ColunaTotal _colunaAcessos = new ColunaTotal("Acessos", "", eEstiloTotalColuna.Numerico, eCorDestaque.Valor);
        public ColunaTotal ColunaAcessos
        {
            get { return _colunaAcessos; }
            set
            {
                if (Equals(_colunaAcessos, value))
                    return;
                _colunaAcessos = value;
            }
        }

        private ColunaTotal _colunaComputador = new ColunaTotal("Acessou pelo computador", "", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);
        public ColunaTotal ColunaComputador
        {
            get { return _colunaComputador; }
            set
            {
                if (Equals(_colunaComputador, value))
                    return;
                _colunaComputador = value;
            }
        }

        private ColunaTotal _colunaCelular = new ColunaTotal("Acessou pelo celular", "", eEstiloTotalColuna.Texto, eCorDestaque.Informacao);                              
        public ColunaTotal ColunaCelular
        {
            get { return _colunaCelular; }
            set
            {
                if (Equals(_colunaCelular, value))
                    return;
                _colunaCelular = value;
            }
        }
        #endregion

        public EstatisticasView(string token)
        {
            InitializeComponent();

            _token = token;
            // For example, on the 15th of a month the range runs from the 1st at midnight to the
            // 16th at midnight.
            DataInicial = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1);
            DataFinal = DateTime.Today.AddDays(1);
        }

        /// <summary>
        /// The start message is logged only after the first load finishes, and it is logged even
        /// when the load fails, because LoadEstatisticas handles its own errors.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            await LoadEstatisticas();
            Serilog.Log.Information("[Estatísticas de uso]: Iniciado");
        }

        /// <summary>
        /// No exception leaves this method, which matters because its callers are async void
        /// handlers. On failure, Estatisticas keeps its previous list.
        /// </summary>
        private async Task LoadEstatisticas()
        {
            Carregando = true;
            try
            {
                // Uses DataInicial and DataFinal as they are at call time.
                Estatisticas = await UsuarioEstatisticasService.GetAll(_token, DataInicial, DataFinal);
                Carregando = false;
                Serilog.Log.Information("[Estatísticas de uso]: Estatísticas carregadas");
            }
            catch (Exception erro)
            {
                Carregando = false;
                Serilog.Log.Error(erro, "[Estatísticas de uso]: Erro");
                MessageBox.Show("Desculpe, não foi possível consultar as estatísticas de uso dos usuários." +
                    "\n\nVerifique sua conexão à internet e tente novamente.",
                    "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Runs the query again with the current dates and token.
        /// </summary>
        private async void Atualizar_Click(object sender, RoutedEventArgs e)
        {
            await LoadEstatisticas();
        }

        private async void ExportarExcel_Click(object sender, RoutedEventArgs e)
        {
            Carregando = true;
            try
            {
                // Builds the table from the grid's layout and the current rows. It is disposed
                // only after the file has been saved and opened.
                using (var dt = EstatisticasGrid.ToDataTable(Estatisticas))
                {
                    // A fresh temporary name with an .xlsx extension, so each export writes a new
                    // file.
                    var arquivoExcel = $"{PastasPadrao.GetArquivoTemporario()}.xlsx";
                    await ExcelHelpers.SaveExcelFileAsync(dt, arquivoExcel, x => x != 5);

                    // UseShellExecute makes the system open the workbook with whatever application
                    // is associated with .xlsx, instead of treating the path as a program.
                    Process.Start(new ProcessStartInfo(arquivoExcel) { UseShellExecute = true });
                    Carregando = false;
                }
            }
            catch (Exception erro)
            {
                Carregando = false;
                Serilog.Log.Error(erro, "Erro ao abrir planilha Excel.");

                // The exception message is shown so the user can see why saving or opening failed.
                MessageBox.Show($"Não foi possível abrir a planilha Excel.\n\nDetalhes: {erro.Message}",
                    "Erro ao abrir planilha", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                // The telemetry event is recorded whether the export succeeded or failed.
                TelemetriaStorage.RegistrarEvento(@"Compartilhamento: Abrir no Excel");
            }
        }
    }
}
