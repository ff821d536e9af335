/*
 * A WPF control that lists activity-history rows per client, drawn from a virtual database,
 * filtered and totalled for display and export. Loading runs through AtualizaAsync: the repository
 * is refreshed with progress reporting, then CarregaRelatorio keeps rows that are visible and of a
 * selected type, and AtualizaCabecalhos builds column totals from that list. Searching and
 * changing the selected types re-run only the filtering and headers, without reloading data.
 * _cancellationSource is shared by reloads, so a new reload cancels the running one and waits for
 * it to finish first. Row selection is reported to listeners as client filters.
 */
using PropertyChanged;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services.Model;
using Serilog;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.AberturasEPerdas.HistoricoAtividade.Visualizacoes
{
    public partial class RelatorioHistoricoAtividadeCliente : UserControl, IRelatorioAtividade, INotifyPropertyChanged
    {
        private readonly Database _virtualDatabase;
        private readonly bool _permiteExportar;
        private readonly HistoricoAtividadeCliente _repositorio;
        private eTipoAtividade[] _tiposSelecionados;
        private CancellationTokenSource? _cancellationSource;
        private readonly Progress<double> _progresso;

        public string Nome => "Histórico de atividade por cliente";
        public eTipo TipoFiltro => eTipo.AtividadeCliente;
        public bool PermiteBusca => true;
        public Database VirtualDatabase => _virtualDatabase;

        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosSelecionadosAlterados;
        public event EventHandler DadosAtualizados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;

        public bool Carregando { get; set; } = true;
        public List<HistoricoAtividadeClienteItem> Clientes { get; set; }
        public ColunaTotal DataHeader { get; set; }
        public ColunaTotal ClienteHeader { get; set; }
        public ColunaTotal TipoHeader { get; set; }
        public ColunaTotal StatusHeader { get; set; }
        public double Progresso { get; set; }
        public bool DataGridVisivel { get; set; }
        /// <summary>
        /// True once the repository holds at least one item, whether or not any survive the search
        /// and type filters.
        /// </summary>
        public bool PossuiResultado => _repositorio == null || _repositorio.Items.Any();
        public bool PainelVisivel { get; set; } = false;
        public bool PossuiPainel => false;
        public bool PermiteVisualizarDetalheCliente => true;
        public event PropertyChangedEventHandler PropertyChanged;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;

        public RelatorioHistoricoAtividadeCliente(Database virtualDatabase, bool permiteExportar, eTipoAtividade[] tiposSelecionados)
        {
            InitializeComponent();
            this.DataContext = this;
            _virtualDatabase = virtualDatabase;
            _tiposSelecionados = tiposSelecionados;
            _repositorio = new HistoricoAtividadeCliente();
            _progresso = new Progress<double>();
            // Progress<T> captures the synchronization context current at construction, so when
            // built on the UI thread the handler runs there and can set Progresso directly.
            _progresso.ProgressChanged += _progresso_ProgressChanged;
            _permiteExportar = permiteExportar;
        }

        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                if (!_permiteExportar)
                {
                    // Disabling clipboard copy mode blocks the grid's own copy shortcut, matching
                    // the guards on the explicit export methods.
                    dataGridClientes.ClipboardCopyMode = DataGridClipboardCopyMode.None;
                }

                // AtualizaAsync rethrows after logging, so a failed load lands in the catch below
                // and the grid stays hidden.
                await AtualizaAsync();
                DataGridVisivel = true;

                Log.Information(Nome);
                TelemetriaStorage.RegistrarEvento(this.Nome);
            }
            catch (Exception ex)
            {
                Log.Error(ex, "Erro ao carregar módulo {Nome}", this.Nome);
                TelemetriaStorage.RegistrarErro($"Erro ao carregar módulo {this.Nome}");
            }
        }

        private void _progresso_ProgressChanged(object sender, double e)
        {
            this.Progresso = e;
        }

        private void CarregaRelatorio()
        {
            // Visivel is the flag updated by the repository's search, so this applies both the
            // search term and the selected activity types; ordering by client then date keeps each
            // client's rows together in time order.
            this.Clientes = _repositorio.Items
                .Where(x => x.Visivel)
                .Where(x => _tiposSelecionados.Contains(x.Tipo))
                .OrderBy(x => x.Cliente)
                .ThenBy(x => x.Data).ToList();
        }

        public void Busca(string termo)
        {
            // The order matters: visibility must be updated before the list is rebuilt, and the
            // headers count clients from the rebuilt list.
            _repositorio.AtualizaVisiveis(termo);
            CarregaRelatorio();
            AtualizaCabecalhos();

            if (!string.IsNullOrWhiteSpace(termo))
            {
                // Selecting every row raises SelectionChanged, so all matching clients are sent on
                // as filters.
                dataGridClientes.SelectAll();
            }
        }

        public string GetCSVContent()
        {
            return dataGridClientes.GetCSVFromObject();
        }

        private void dataGridClientes_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Several rows of one client produce equal-looking filters; Distinct collapses them
            // only as far as Filtro's equality defines it.
            var filtros = dataGridClientes.SelectedItems.Cast<HistoricoAtividadeClienteItem>().Select(item => new Filtro(eTipo.AtividadeCliente, item.ClienteID, item.Cliente)).Distinct().ToList();
            FiltrosSelecionadosAlterados.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(filtros));
        }

        public async Task AtualizaAsync()
        {
            try
            {
                Carregando = true;

                // Cancels any running reload, then polls every 50 ms until that reload's finally
                // clears the field, so two reloads never fill the repository at once.
                _cancellationSource?.Cancel();
                while (_cancellationSource is not null)
                {
                    await Task.Delay(50);
                }

                _cancellationSource = new CancellationTokenSource();
                CancellationToken cancellationToken = _cancellationSource.Token;

                try
                {
                    await _repositorio.AtualizaAsync(_virtualDatabase, _progresso, cancellationToken);
                    // Filtering and header building run off the UI thread; the token only stops
                    // this work if cancellation happens before it starts.
                    await Task.Run(() =>
                    {
                        this.CarregaRelatorio();
                        AtualizaCabecalhos();
                    }, cancellationToken);

                    // Carregando is cleared only on success, so an error leaves the control in the
                    // loading state.
                    DadosAtualizados?.Invoke(this, EventArgs.Empty);
                    Carregando = false;
                }
                catch (OperationCanceledException)
                {
                }
                // Runs after success, cancellation or error, which releases the wait loop
                // of a newer call. After a cancellation Carregando stays true, because the newer
                // call now owns the loading state.
                finally
                {
                    _cancellationSource = null;
                }
            }
            catch (Exception ex)
            {
                Log.Error(ex, "Erro ao carregar relatório {Nome}", this.Nome);
                throw;
            }
        }

        private void AtualizaCabecalhos()
        {
            this.DataHeader = new ColunaTotal("Data", _virtualDatabase.GetPeriodoSelecionado().ToString());

            // Counts distinct client IDs, not rows: rows for IDs 5, 5 and 9 give "2 clientes", and
            // a single ID gives "1 cliente".
            var quantidadeClientes = this.Clientes.Select(x => x.ClienteID).Distinct().Count();
            var complementoClientes = quantidadeClientes == 1 ? "cliente" : "clientes";
            this.ClienteHeader = new ColunaTotal("Cliente", quantidadeClientes.FormatAsNumeric() + " " + complementoClientes);

            // These two columns carry no totals, so a dash is shown.
            this.TipoHeader = new ColunaTotal("Novo status", "-");
            this.StatusHeader = new ColunaTotal("Motivo", "-");
        }

        public void CopiarConteudoParaAreaDeTransferencia()
        {
            if (!_permiteExportar)
            {
                return;
            }

            // Copying is refused here as well as through the grid shortcut when export is not
            // allowed.
            dataGridClientes.Copiar();
        }

        public async Task SaveExcelFile(string caminho)
        {
            if (!_permiteExportar)
            {
                return;
            }

            // Only the currently filtered and sorted rows are written, in the same order as on
            // screen.
            DataTable data = dataGridClientes.ToDataTable(this.Clientes.ToList());
            await Helpers.ExcelHelpers.SaveExcelFileAsync(data, caminho);
        }

        public async Task AtualizaTiposSelecionadosAsync(eTipoAtividade[] tiposSelecionados, List<IElementoTipoAtividade> tiposAtividades)
        {
            // Only the type filter changes; the repository is not reloaded, so the method
            // completes synchronously despite being async.
            _tiposSelecionados = tiposSelecionados;
            CarregaRelatorio();
            AtualizaCabecalhos();
        }
    }
}
