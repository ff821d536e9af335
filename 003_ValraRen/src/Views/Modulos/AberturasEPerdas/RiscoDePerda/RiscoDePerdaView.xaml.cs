/*
 * Shows clients at risk of being lost in a sortable grid, along with a client side panel, a
 * settings panel, a text search and Excel export. On load it reads the permission flag from the
 * Database and restores the two panel flags from Preferencias. It then calls Atualiza, which
 * builds the rows on a worker thread, sorts them by ChancePerda and exposes them through a
 * collection view. Searching filters that view and rebuilds the column headers with the visible
 * count, and selecting rows raises quick-filter events for the host. Every bindable property
 * raises PropertyChanged only when its value actually changes.
 */
using ClosedXML.Excel;
using ValraRen.Helpers;
using ValraRen.Model;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls;
using ValraRen.Services;
using Serilog;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using ValraRen.Helpers.Extensions;
using Cyreren.Services.Model;

namespace ValraRen.Views.Modulos.AberturasEPerdas.RiscoDePerda
{
    /// <summary>
    /// Lógica interna para RiscoDePerdaView.xaml
    /// </summary>
    public partial class RiscoDePerdaView : UserControl, IModulo, IDisposable, INotifyPropertyChanged
    {
        private Database _virtualDatabase;
        private List<ItemListaRiscoDePerda> _lista;
        private ICollectionView _listaView;
        private Func<double, string> _formatLegendaGrafico;
        private DataGridClipboardCopyMode _tipoCopiaDatagrid;
        private bool _colunaPercentualVisivel;
        private bool _dataGridVisivel;
        private bool _buscaVisivel;
        private bool _possuiPermissao;
        private bool _painelClienteVisivel;
        private bool _painelConfiguracoesVisivel;
        private int[] _clientesSelecionados;
        private bool _permiteCompartilhar;
        private ColunaTotal _colunaCliente;
        private ColunaTotal _colunaChance;
        private ColunaTotal _colunaUltimaCompra;
        private ColunaTotal _colunaValorPorMes;
        private ColunaTotal _colunaValorTotal;
        private ColunaTotal _colunaRepresentante;
        private ColunaTotal _colunaDiasInativo;
        private bool _telaCheia;
        private bool _estaProcessando;

        public event PropertyChangedEventHandler PropertyChanged;

        public Database VirtualDatabase
        {
            get => _virtualDatabase;
            private set
            {
                if (object.Equals(_virtualDatabase, value))
                    return;
                _virtualDatabase = value;
                // PossuiResultado has no setter of its own, so it is announced here whenever the
                // database it reads from is replaced.
                OnPropertyChanged(nameof(PossuiResultado));
                OnPropertyChanged(nameof(VirtualDatabase));
            }
        }

        public List<ItemListaRiscoDePerda> Lista
        {
            get => _lista;
            set
            {
                if (object.Equals(_lista, value))
                    return;
                _lista = value;
                OnPropertyChanged(nameof(Lista));
            }
        }

        public ICollectionView ListaView
        {
            get => _listaView;
            set
            {
                if (object.Equals(_listaView, value))
                    return;
                _listaView = value;
                OnPropertyChanged(nameof(ListaView));
            }
        }

        /// <summary>
        /// Becomes true in the Loaded handler's finally block, even when loading failed. Until then
        /// SalvaPreferencias ignores panel changes, so restoring the saved flags does not write
        /// them straight back.
        /// </summary>
        private bool _iniciado;

        public bool Carregando { get => _carregando; set { if (_carregando == value) { return; } _carregando = value; OnPropertyChanged(nameof(Carregando)); } }

        /// <summary>
        /// Starts as true so the loading state shows before the first Atualiza. If PossuiPermissao
        /// is false, Atualiza returns before touching it, so it stays true.
        /// </summary>
        private bool _carregando = true;

        public Func<double, string> FormatLegendaGrafico
        {
            get => _formatLegendaGrafico;
            set
            {
                if (object.Equals(_formatLegendaGrafico, value))
                    return;
                _formatLegendaGrafico = value;
                OnPropertyChanged(nameof(FormatLegendaGrafico));
            }
        }

        public DataGridClipboardCopyMode TipoCopiaDatagrid
        {
            get => _tipoCopiaDatagrid;
            set
            {
                if (_tipoCopiaDatagrid == value)
                    return;
                _tipoCopiaDatagrid = value;
                OnPropertyChanged(nameof(TipoCopiaDatagrid));
            }
        }

        public bool ColunaPercentualVisivel
        {
            get => _colunaPercentualVisivel;
            set
            {
                if (_colunaPercentualVisivel == value)
                    return;
                _colunaPercentualVisivel = value;
                OnPropertyChanged(nameof(ColunaPercentualVisivel));
            }
        }

        public bool DataGridVisivel
        {
            get => _dataGridVisivel;
            set
            {
                if (_dataGridVisivel == value)
                    return;
                _dataGridVisivel = value;
                OnPropertyChanged(nameof(DataGridVisivel));
            }
        }

        public bool BuscaVisivel
        {
            get => _buscaVisivel;
            set
            {
                if (_buscaVisivel == value)
                    return;
                _buscaVisivel = value;
                OnPropertyChanged(nameof(BuscaVisivel));
            }
        }

        public bool PossuiPermissao
        {
            get => _possuiPermissao;
            set
            {
                if (_possuiPermissao == value)
                    return;
                _possuiPermissao = value;
                OnPropertyChanged(nameof(PossuiPermissao));
            }
        }

        public bool PainelClienteVisivel
        {
            get => _painelClienteVisivel;
            set
            {
                if (_painelClienteVisivel == value)
                    return;
                _painelClienteVisivel = value;
                // The hook runs before this property's own notification, so the other panel is
                // already closed when bindings see this change.
                OnPainelClienteVisivelChanged();
                OnPropertyChanged(nameof(PainelClienteVisivel));
            }
        }

        public bool PainelConfiguracoesVisivel
        {
            get => _painelConfiguracoesVisivel;
            set
            {
                if (_painelConfiguracoesVisivel == value)
                    return;
                _painelConfiguracoesVisivel = value;
                OnPainelConfiguracoesVisivelChanged();
                OnPropertyChanged(nameof(PainelConfiguracoesVisivel));
            }
        }

        public int[] ClientesSelecionados
        {
            get => _clientesSelecionados;
            set
            {
                if (object.Equals(_clientesSelecionados, value))
                    return;
                _clientesSelecionados = value;
                OnPropertyChanged(nameof(ClientesSelecionados));
            }
        }

        /// <summary>
        /// Keeps the two side panels mutually exclusive and persists the pair. Example: opening
        /// settings sets PainelClienteVisivel to false. That setter calls
        /// OnPainelClienteVisivelChanged, which sees false, closes nothing and saves. Control then
        /// returns here and saves again. The equality guards in the setters stop the two hooks from
        /// calling each other forever.
        /// </summary>
        public void OnPainelConfiguracoesVisivelChanged()
        {
            if (PainelConfiguracoesVisivel)
                PainelClienteVisivel = false;
            SalvaPreferencias();
        }

        /// <summary>
        /// Mirror of OnPainelConfiguracoesVisivelChanged: opening the client panel closes the
        /// settings panel, then both flags are saved.
        /// </summary>
        public void OnPainelClienteVisivelChanged()
        {
            if (PainelClienteVisivel)
                PainelConfiguracoesVisivel = false;
            SalvaPreferencias();
        }

        public bool PermiteCompartilhar
        {
            get => _permiteCompartilhar;
            private set
            {
                if (_permiteCompartilhar == value)
                    return;
                _permiteCompartilhar = value;
                OnPropertyChanged(nameof(PermiteCompartilhar));
            }
        }

        /// <summary>
        /// Exposes SaveExcel as a delegate so the host can export to a path it chooses.
        /// </summary>
        public Func<string, Task> CreateExcelFile => SaveExcel;

        /// <summary>
        /// A new delegate is created on each read, and it copies nothing if dataGrid is null.
        /// </summary>
        public Action CopiarConteudo => new Action(() => dataGrid?.Copiar());

        public string NomeModuloCompartilhamento => "Relatório de clientes em risco de perda";

        public ColunaTotal ColunaCliente
        {
            get => _colunaCliente;
            private set
            {
                if (object.Equals(_colunaCliente, value))
                    return;
                _colunaCliente = value;
                OnPropertyChanged(nameof(ColunaCliente));
            }
        }

        public ColunaTotal ColunaChance
        {
            get => _colunaChance;
            private set
            {
                if (object.Equals(_colunaChance, value))
                    return;
                _colunaChance = value;
                OnPropertyChanged(nameof(ColunaChance));
            }
        }

        public ColunaTotal ColunaUltimaCompra
        {
            get => _colunaUltimaCompra;
            private set
            {
                if (object.Equals(_colunaUltimaCompra, value))
                    return;
                _colunaUltimaCompra = value;
                OnPropertyChanged(nameof(ColunaUltimaCompra));
            }
        }

        public ColunaTotal ColunaValorPorMes
        {
            get => _colunaValorPorMes;
            private set
            {
                if (object.Equals(_colunaValorPorMes, value))
                    return;
                _colunaValorPorMes = value;
                OnPropertyChanged(nameof(ColunaValorPorMes));
            }
        }

        public ColunaTotal ColunaValorTotal
        {
            get => _colunaValorTotal;
            private set
            {
                if (object.Equals(_colunaValorTotal, value))
                    return;
                _colunaValorTotal = value;
                OnPropertyChanged(nameof(ColunaValorTotal));
            }
        }

        public ColunaTotal ColunaRepresentante
        {
            get => _colunaRepresentante;
            private set
            {
                if (object.Equals(_colunaRepresentante, value))
                    return;
                _colunaRepresentante = value;
                OnPropertyChanged(nameof(ColunaRepresentante));
            }
        }

        public ColunaTotal ColunaDiasInativo
        {
            get => _colunaDiasInativo;
            private set
            {
                if (object.Equals(_colunaDiasInativo, value))
                    return;
                _colunaDiasInativo = value;
                OnPropertyChanged(nameof(ColunaDiasInativo));
            }
        }

        public eModulo TipoModulo => eModulo.RiscoDePerda;

        public string Nome => "Risco de Perda";

        /// <summary>
        /// FindResource throws when the key cannot be found in the resource lookup chain.
        /// </summary>
        public ImageSource Icone => (ImageSource)FindResource("IconeMenuRiscoDePerda");
        public bool PermiteFiltros => true;

        public bool TelaCheia
        {
            get => _telaCheia;
            set
            {
                if (_telaCheia == value)
                    return;
                _telaCheia = value;
                OnPropertyChanged(nameof(TelaCheia));
            }
        }

        public bool EstaProcessando
        {
            get => _estaProcessando;
            set
            {
                if (_estaProcessando == value)
                    return;
                _estaProcessando = value;
                OnPropertyChanged(nameof(EstaProcessando));
            }
        }

        public bool PermiteBusca => false;

        public bool PermiteData => false;

        private bool _telaGrande;

        public bool TelaGrande { get => _telaGrande; set { if (_telaGrande == value) { return; } _telaGrande = value; OnPropertyChanged(nameof(TelaGrande)); } }

        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;

        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosRapidosAlterados;

        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;

        /// <summary>
        /// True while no database is set or when the database holds at least one sale. It is false
        /// only for a database whose Vendas is empty.
        /// </summary>
        public bool PossuiResultado => VirtualDatabase is null || VirtualDatabase.Vendas.Any();

        private double _larguraMinimaTelaGrande = 800;

        public double LarguraMinimaTelaGrande { get => _larguraMinimaTelaGrande; set { if (_larguraMinimaTelaGrande == value) { return; } _larguraMinimaTelaGrande = value; OnPropertyChanged(nameof(LarguraMinimaTelaGrande)); } }

        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosSelecionadosAlterados;

        public event EventHandler DadosAtualizados;

        public event EventHandler<NavegarModuloEventArgs> NavegarParaModulo;

        /// <summary>
        /// The clipboard mode is forced off at once when exporting is not allowed. The bound
        /// TipoCopiaDatagrid is only set after the first load.
        /// </summary>
        public RiscoDePerdaView(Database database, bool permiteExportar)
        {
            InitializeComponent();
            VirtualDatabase = database;
            PermiteCompartilhar = permiteExportar;
            if (!permiteExportar)
                dataGrid.ClipboardCopyMode = DataGridClipboardCopyMode.None;
        }

        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            Log.Information("[Risco de Perda]: Iniciando...");

            try
            {
                // Must be set before Atualiza, which returns without loading when this is false.
                PossuiPermissao = VirtualDatabase.PossuiValor;

                var preferencias = Preferencias.GetPreferencias();
                // Both flags are restored while _iniciado is still false, so their setters do not
                // save. If both were saved as true, the client panel opens first and then the
                // settings panel closes it, leaving only settings visible.
                PainelClienteVisivel = preferencias.RiscoDePerda_PainelClienteVisivel;
                PainelConfiguracoesVisivel = preferencias.RiscoDePerda_PainelAtividadeVisivel;

                // If Atualiza throws, control goes to the catch below, and the copy mode and
                // telemetry steps are skipped.
                await Atualiza();
                // Copying with headers is offered only when sharing is permitted.
                TipoCopiaDatagrid = PermiteCompartilhar ? DataGridClipboardCopyMode.IncludeHeader : DataGridClipboardCopyMode.None;
                TelemetriaStorage.RegistrarEvento("Risco de perda");
                Log.Information("[Risco de Perda]: Carregado com sucesso");
            }
            catch (Exception erro)
            {
                Log.Error(erro, "[Risco de Perda]: Erro");
            }
            finally
            {
                Log.Information("[Risco de Perda]: Finalizado");
                // Set in finally so that later panel toggles are persisted whether or not loading
                // succeeded.
                _iniciado = true;
            }
        }

        /// <summary>
        /// Rebuilds the rows from VirtualDatabase, on load and when activity parameters change.
        /// Callers must handle exceptions, since failures are rethrown after Carregando is reset.
        /// </summary>
        public async Task Atualiza()
        {
            if (!PossuiPermissao)
                return;

            Carregando = true;

            try
            {
                // The rows are built and sorted on a thread-pool thread, highest ChancePerda
                // first. The await resumes on the calling context, so the property sets below
                // happen there.
                Lista = await Task.Run(() => ItemListaRiscoDePerda.Lista(VirtualDatabase)
                    .OrderByDescending(x => x.ChancePerda)
                    .ToList());

                // The header first shows the full row count; a later search narrows it.
                FormataColunas(Lista.Count);

                // Lista is a new list each time, so this is a fresh view without any filter the
                // search had set. The search box is hidden to match.
                ListaView = CollectionViewSource.GetDefaultView(Lista);
                DataGridVisivel = true;
                BuscaVisivel = false;
            }
            catch
            {
                throw;
            }
            finally
            {
                Carregando = false;
            }
        }

        /// <summary>
        /// Recreates every column header object, so each binding receives a new ColunaTotal. Only
        /// the client header depends on the argument: 1 gives the singular 'cliente', while 0 or 25
        /// give 'clientes'. Does nothing while no database is set.
        /// </summary>
        private void FormataColunas(int quantidadeClientes)
        {
            if (VirtualDatabase is null) return;

            ColunaCliente = new("Cliente", $"{quantidadeClientes.FormatAsNumeric()} {(quantidadeClientes == 1 ? "cliente" : "clientes")}");
            ColunaChance = new("Risco de perda", estilo: eEstiloTotalColuna.Percentual, cor: eCorDestaque.KPI,
                descricao: "O risco de perda é a chance do cliente deixar de comprar em breve.\n\nÉ calculado automaticamente levando em consideração os hábitos de compra do cliente, como a 'frequencia', 'variedade de produtos comprados', e 'tempo de vida'.\n\nVocê pode melhorar esse índice oferecendo novos produtos ao cliente, fazendo vendas maiores e com maior constância.");
            ColunaUltimaCompra = new("Última compra", estilo: eEstiloTotalColuna.Numerico, cor: eCorDestaque.Informacao);
            ColunaValorPorMes = new("Valor médio mensal", estilo: eEstiloTotalColuna.Dinheiro, cor: eCorDestaque.Informacao, descricao: "Valor médio que o cliente compra por mês.\n\nClientes com poucas compras podem não ter esse valor exibido.");
            ColunaValorTotal = new("Valor total", estilo: eEstiloTotalColuna.Dinheiro, cor: eCorDestaque.Informacao);
            ColunaRepresentante = new("Último representante", estilo: eEstiloTotalColuna.Texto, cor: eCorDestaque.Informacao);
            ColunaDiasInativo = new("Se tornará inativo em", estilo: eEstiloTotalColuna.Numerico, cor: eCorDestaque.Informacao);
        }

        public void Dispose()
        {

        }

        /// <summary>
        /// Builds a DataTable from the grid's columns and the full Lista, not the filtered view,
        /// and writes it to caminho. The table is disposed after the write finishes.
        /// </summary>
        private async Task SaveExcel(string caminho)
        {
            // Throws ArgumentNullException before any file is written.
            ArgumentNullException.ThrowIfNull(dataGrid, nameof(dataGrid));

            using DataTable dataTable = dataGrid.ToDataTable(Lista);

            await ExcelHelpers.SaveExcelFileAsync(dataTable, caminho);
        }

        private void dataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Each selected row becomes a client filter carrying its ClienteID and name, so two
            // selected rows give two filters.
            var lista = dataGrid.SelectedItems.Cast<ItemListaRiscoDePerda>().Select(item => new Filtro(eTipo.Cliente, item.ClienteID, item.Cliente)).ToList();

            // The host is told only when something is selected, but ClientesSelecionados is always
            // replaced and becomes an empty array when the selection is cleared.
            if (lista.Count != 0)
                FiltrosRapidosAlterados.Invoke(this, new(lista));
            ClientesSelecionados = lista.Select(filtro => filtro.Id.Value).ToArray();
        }

        private void Busca_BuscaAtualizada(object sender, EventArgs e)
        {
            var busca = new BuscaHelper(Busca.Valor);

            // Rows are matched against the search text by client name and last representative; any
            // item that is not a row stays visible.
            ListaView.Filter = item =>
            {
                if (item is not ItemListaRiscoDePerda i)
                    return true;
                else
                    return busca.EhVisivel(i.Cliente, i.UltimoRepresentante);
            };

            // Enumerating the view applies the new filter, so the header shows the visible total,
            // for example 7 clientes out of 120.
            var quantidade = ListaView.Cast<object>().Count();
            FormataColunas(quantidade);
        }

        private void PainelCliente_AdicionarAba(object sender, AdicionarAbaEventArgs e)
        {
            // Forwards the request with the panel as sender.
            AdicionarAba?.Invoke(sender, e);
        }

        private void UserControl_Unloaded(object sender, RoutedEventArgs e)
        {
            // Writes only the client panel flag, onto the object returned by GetPreferencias.
            Preferencias.GetPreferencias().RiscoDePerda_PainelClienteVisivel = PainelClienteVisivel;
        }

        private void Busca_BuscaFechada(object sender, EventArgs e)
        {
            BuscaVisivel = false;
        }

        /// <summary>
        /// This is an async void event handler, so errors are logged here instead of escaping to
        /// the dispatcher.
        /// </summary>
        private async void PainelConfigurarAtividade_ParametrosAtualizados(object sender, EventArgs e)
        {
            try
            {
                await Atualiza();
            }
            catch (Exception erro)
            {
                Log.Error(erro, "[Risco de Perda]: Erro");
            }
        }

        private void PainelConfigurarAtividade_BotaoFecharClicado(object sender, EventArgs e)
        {
            PainelConfiguracoesVisivel = false;
        }

        /// <summary>
        /// Writes both panel flags and saves them, but only after the Loaded handler has finished.
        /// </summary>
        private void SalvaPreferencias()
        {
            if (!_iniciado)
                return;
            var preferencias = Preferencias.GetPreferencias();
            preferencias.RiscoDePerda_PainelAtividadeVisivel = PainelConfiguracoesVisivel;
            preferencias.RiscoDePerda_PainelClienteVisivel = PainelClienteVisivel;
            preferencias.Salvar();
        }

        private void PainelClienteControl_BotaoFecharClicado(object sender, EventArgs e)
        {
            PainelClienteVisivel = false;
        }

        /// <summary>
        /// Called only by setters that saw a real change, plus the extra PossuiResultado notice
        /// from the VirtualDatabase setter.
        /// </summary>
        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
