/*
 * Shows city activity grouped by activity type in a grid, and turns selected rows into city quick
 * filters. The constructor only stores its inputs. The Loaded handler sets the clipboard mode and
 * calls AtualizaAsync. AtualizaAsync computes the rows on a worker thread, publishes them through
 * RepositorioVisivel, then raises DadosAtualizados. AtualizaTiposSelecionadosAsync replaces the
 * types and activity list before reloading. Selecting rows joins the activity entries of the
 * chosen types to the database's cities and raises FiltrosSelecionadosAlterados. The export
 * methods read the grid and the visible rows.
 */
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services.Model;
using Serilog;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Clientes.Atividade.Visualizacoes
{
    /// <summary>
    /// Portfolio activity of cities grouped by activity type: one row per type with the counts and
    /// sums of RelatorioAtividadeCidadeStatusList. Selecting rows publishes the cities of those
    /// types as quick filters.
    /// </summary>
    public partial class RelatorioAtividadeCidadeStatus : UserControl, AberturasEPerdas.IRelatorioAtividade, System.ComponentModel.INotifyPropertyChanged
    {
        readonly Database _virtualDatabase;
        readonly bool _permiteExportar;
        readonly bool _colunasPercentual;
        /// <summary>
        /// This is handed to Lista on every load as its progress sink.
        /// </summary>
        readonly Progress<double> _progresso = new();
        /// <summary>
        /// Every item must be an ElementoTipoAtividade, because the Cast in the constructor and in
        /// AtualizaTiposSelecionadosAsync throws InvalidCastException on any other implementation.
        /// </summary>
        private List<ElementoTipoAtividade> _tiposAtividades;
        private eTipoAtividade[] _tiposSelecionados;
        /// <summary>
        /// This stays null until the first load completes; it holds the full computed list.
        /// </summary>
        private List<RelatorioAtividadeCidadeStatusList> _repositorio;

        List<RelatorioAtividadeCidadeStatusList> _repositorioVisivel;
        public List<RelatorioAtividadeCidadeStatusList> RepositorioVisivel
        {
            get => _repositorioVisivel;
            private set
            {
                _repositorioVisivel = value;
                // The setter always notifies, even when the same list is assigned, so the grid
                // rebinds on every reload.
                OnPropertyChanged();
            }
        }

        public string Nome => "Relatório de atividade de cidades";
        public bool PermiteBusca => false;
        /// <summary>
        /// Before the first load this reports a result, so the report is not shown as empty while
        /// loading; afterwards it is true only when Lista returned rows.
        /// </summary>
        public bool PossuiResultado => _repositorio is null || _repositorio.Any();
        public bool PainelVisivel { get; set; }
        public bool PossuiPainel => false;
        public bool PermiteVisualizarDetalheCliente => false;

        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosSelecionadosAlterados;
        public event EventHandler DadosAtualizados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;

        public RelatorioAtividadeCidadeStatus(Database virtualDatabase, List<IElementoTipoAtividade> tiposAtividades, eTipoAtividade[] tiposSelecionados, bool permiteExportar, bool colunasPercentual)
        {
            // DataContext is set before InitializeComponent so the XAML bindings resolve against
            // this control.
            DataContext = this;
            InitializeComponent();

            _virtualDatabase = virtualDatabase;
            // The list is materialised here, so later changes to the caller's list do not reach
            // the report.
            _tiposAtividades = tiposAtividades.Cast<ElementoTipoAtividade>().ToList();
            _tiposSelecionados = tiposSelecionados;
            _permiteExportar = permiteExportar;
            _colunasPercentual = colunasPercentual;
        }

        /// <summary>
        /// This is async void, so the catch below is what keeps a load failure from escaping to the
        /// dispatcher.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // When export is not allowed, Ctrl+C on the grid copies nothing;
                // CopiarConteudoParaAreaDeTransferencia is a separate path.
                if (!_permiteExportar)
                    dataGridStatus.ClipboardCopyMode = DataGridClipboardCopyMode.None;

                await AtualizaAsync();
                Log.Information(Nome);
                TelemetriaStorage.RegistrarEvento("Relatório de atividade de cidade por status");
            }
            catch (Exception exception)
            {
                Log.Error(exception, "Erro ao carregar módulo {Nome}", Nome);
                TelemetriaStorage.RegistrarErro("Erro ao carregar módulo " + Nome);
            }
        }

        public async Task AtualizaAsync()
        {
            // ToList runs inside Task.Run, so the whole enumeration of Lista happens off the UI
            // thread. After the await, execution continues on the UI thread, where the grid
            // binding is updated.
            await Task.Run(() => _repositorio = RelatorioAtividadeCidadeStatusList.Lista(_virtualDatabase, _tiposSelecionados, _tiposAtividades, _colunasPercentual, _progresso).ToList());
            // A separate copy is published, so the visible list and _repositorio are distinct List
            // instances.
            RepositorioVisivel = _repositorio.ToList();
            DadosAtualizados?.Invoke(this, EventArgs.Empty);
        }

        public async Task AtualizaTiposSelecionadosAsync(eTipoAtividade[] tiposSelecionados, List<IElementoTipoAtividade> tiposAtividades)
        {
            _tiposSelecionados = tiposSelecionados;
            _tiposAtividades = tiposAtividades.Cast<ElementoTipoAtividade>().ToList();
            await AtualizaAsync();
        }

        /// <summary>
        /// Does nothing; PermiteBusca is false for this report.
        /// </summary>
        public void Busca(string termo)
        {
        }

        private void DataGridStatus_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // An empty selection gives an empty type list, which publishes an empty filter list.
            var tiposSelecionados = dataGridStatus.SelectedItems.Cast<RelatorioAtividadeCidadeStatusList>().Select(t => t.Tipo).ToList();

            // This is an inner join on ElementoID and city ID, so activity entries with no
            // matching city produce no filter. One filter is made per entry, so a city listed
            // under two selected types yields two filters.
            var filtros = _tiposAtividades
                .Where(c => tiposSelecionados.Contains(c.TipoAtividade))
                .Join(_virtualDatabase.Cidades,
                      atividade => atividade.ElementoID,
                      cidade => cidade.ID,
                      (atividade, cidade) => new Filtro(eTipo.Cidade, atividade.ElementoID, cidade.Nome))
                .ToList();

            FiltrosSelecionadosAlterados?.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(filtros));
        }

        public string GetCSVContent() => dataGridStatus.GetCSVFromObject();

        public void CopiarConteudoParaAreaDeTransferencia() => dataGridStatus.Copiar();

        public async Task SaveExcelFile(string caminho)
        {
            // The sheet is built from the grid's columns over RepositorioVisivel, not over the
            // full _repositorio.
            await ExcelHelpers.SaveExcelFileAsync(dataGridStatus.ToDataTable(RepositorioVisivel), caminho);
        }

        protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            // CallerMemberName fills propertyName with the calling property, as in the
            // RepositorioVisivel setter.
            PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }
    }
}
