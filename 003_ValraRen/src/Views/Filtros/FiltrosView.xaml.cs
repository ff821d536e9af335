/*
 * Lets the user choose data filters over a virtual database, listing filterable element types and
 * saved filter sets side by side. Selecting a type loads its entities on a background task, and
 * each row toggle immediately rewrites that type's filters in the database. Selecting a saved set
 * shows a separate panel that can apply or delete the set instead. Because the database is edited
 * live, a snapshot of its filters is put back when the window unloads; Apply replaces that
 * snapshot first. Window size is stored in the preferences, and the main window is marked as
 * having a visible child while this one is open.
 */
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.SuperListbox;
using ValraRen.Views.Filtros.Controls.Conjuntos;
using Cyreren.Helpers.Extensions;
using Cyreren.Services.Model;
using Serilog;
using System;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data.Common;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;

namespace ValraRen.Views.Filtros
{
    public partial class FiltrosView : WindowNoMinimize, INotifyPropertyChanged
    {
        /// <summary>
        /// Database whose Filtros collection is changed in place while the window is open; every
        /// selection toggle writes to it directly.
        /// </summary>
        private readonly Database _virtualDatabase;
        /// <summary>
        /// Type to preselect when the list of types is built; it stays null when the one-argument
        /// constructor is used.
        /// </summary>
        private readonly eTipo? _tipoInicial;
        /// <summary>
        /// Filters written back to the database on unload: the state at construction, or the state
        /// at the moment Apply was clicked.
        /// </summary>
        private List<Filtro> _filtrosAoFechar;
        /// <summary>
        /// Set only by Apply and passed as the flag of the final AdicionaFiltrosAsync call on
        /// unload.
        /// </summary>
        private bool _atualizarDadosAoFechar;
        private readonly IPreferencias _preferencias;
        private ICollectionView _tiposExibidosComCategorias;
        private SuperListboxItem _tipoSelecionado;
        private bool painelFiltrosVisivel;
        private bool painelConjuntoFiltrosVisivel;
        private ObservableCollection<SuperListboxItem> tiposExibidos;
        private ICollectionView _listaView;
        /// <summary>
        /// Full entity list of the selected type, including rows hidden by the search; selections
        /// are persisted from this list.
        /// </summary>
        private List<FiltroItem> _filtrosAtuais;
        /// <summary>
        /// Snapshot of the rows that pass the current search; select-all, deselect-all and the
        /// button states work only on these.
        /// </summary>
        private ImmutableList<FiltroItem> _filtrosVisiveis;
        private bool painelDetalhesVisivel;
        private bool carregando;
        private bool salvarFiltrosVisivel;
        private string _salvarFiltrosDescricao;
        private bool selecionarFiltrosAtivado;
        private bool botaoDesmarcarVisivel;
        private string tituloLegenda;
        private string descricaoLegenda;
        private Tipo tipoAtual;
        private ConjuntosParams _conjuntosParametros;
        private bool _colunaClienteVisivel;
        private ColunaTotal _elementoHeader;
        private ColunaTotal _valorHeader;
        private ColunaTotal _clientesHeader;
        /// <summary>
        /// Replaced on each type load so that a result from an earlier, superseded load can be
        /// detected and discarded.
        /// </summary>
        private CancellationTokenSource _cts = new CancellationTokenSource();

        public ICollectionView TiposExibidosComCategorias
        {
            get => _tiposExibidosComCategorias;
            private set
            {
                // Skipping equal values avoids raising change notifications that would make
                // bindings refresh for nothing.
                if (Equals(_tiposExibidosComCategorias, value))
                    return;

                _tiposExibidosComCategorias = value;
                OnPropertyChanged(nameof(TiposExibidosComCategorias));
            }
        }

        public SuperListboxItem TipoSelecionado
        {
            get => _tipoSelecionado;
            set
            {
                if (Equals(_tipoSelecionado, value))
                    return;

                _tipoSelecionado = value;

                // TextoSelecao is computed from this property, so it is notified here. The detail
                // load starts before the TipoSelecionado notification is raised.
                OnPropertyChanged(nameof(TextoSelecao));
                OnTipoSelecionadoChanged();
                OnPropertyChanged(nameof(TipoSelecionado));
            }
        }

        /// <summary>
        /// Fire-and-forget: it runs synchronously up to the first await inside the load. The client
        /// column stays visible when nothing is selected or when the item has no Elemento, and is
        /// hidden only for Feitos and Cliente.
        /// </summary>
        public async void OnTipoSelecionadoChanged()
        {
            this.ColunaClienteVisivel = this.TipoSelecionado is not { Elemento.TipoBanco: eTipo.Feitos }
                                     && this.TipoSelecionado is not { Elemento.TipoBanco: eTipo.Cliente };

            await this.CarregaDetalhesAsync();
        }

        public bool PainelFiltrosVisivel
        {
            get => painelFiltrosVisivel;
            set
            {
                if (painelFiltrosVisivel == value)
                    return;

                painelFiltrosVisivel = value;
                OnPropertyChanged(nameof(PainelFiltrosVisivel));
            }
        }

        public bool PainelConjuntoFiltrosVisivel
        {
            get => this.painelConjuntoFiltrosVisivel;
            set
            {
                if (this.painelConjuntoFiltrosVisivel == value)
                    return;

                this.painelConjuntoFiltrosVisivel = value;
                // AplicarFiltrosVisivel has no setter and is computed from this flag, so its
                // notification is raised from here.
                OnPropertyChanged(nameof(this.AplicarFiltrosVisivel));
                OnPropertyChanged(nameof(this.PainelConjuntoFiltrosVisivel));
            }
        }

        public bool AplicarFiltrosVisivel
        {
            // The Apply button and the saved-set panel are never shown together.
            get => !this.PainelConjuntoFiltrosVisivel;
        }

        public ObservableCollection<SuperListboxItem> TiposExibidos
        {
            get => tiposExibidos;
            private set
            {
                if (Equals(tiposExibidos, value))
                    return;

                tiposExibidos = value;
                OnPropertyChanged();
            }
        }

        public ICollectionView ListaView
        {
            get => _listaView;
            set
            {
                if (Equals(_listaView, value))
                    return;

                _listaView = value;
                OnPropertyChanged();
            }
        }

        public List<FiltroItem> FiltrosAtuais
        {
            get => _filtrosAtuais;
            set
            {
                if (Equals(_filtrosAtuais, value))
                    return;

                _filtrosAtuais = value;
                OnPropertyChanged(nameof(FiltrosAtuais));
            }
        }

        public ImmutableList<FiltroItem> FiltrosVisiveis
        {
            get => _filtrosVisiveis;
            set
            {
                if (Equals(_filtrosVisiveis, value))
                    return;

                _filtrosVisiveis = value;
                OnPropertyChanged(nameof(FiltrosVisiveis));
            }
        }

        public bool PainelDetalhesVisivel
        {
            get => painelDetalhesVisivel;
            set
            {
                if (painelDetalhesVisivel == value)
                    return;

                painelDetalhesVisivel = value;
                OnPropertyChanged(nameof(PainelDetalhesVisivel));
            }
        }

        public bool Carregando
        {
            get => carregando;
            set
            {
                if (carregando == value)
                    return;

                carregando = value;
                // Runs on both transitions of Carregando, so the search box is cleared and focused
                // when a load starts and again when it ends.
                OnCarregandoChanged();
                OnPropertyChanged(nameof(Carregando));
            }
        }

        public async void OnCarregandoChanged()
        {
            // Also fire-and-forget; the text is cleared only after the 20 ms wait, even if
            // Carregando has changed again in the meantime.
            await Task.Delay(20);
            this.BuscaFiltros.Texto.Text = string.Empty;
            this.BuscaFiltros.Focus();
        }

        public bool SalvarFiltrosVisivel
        {
            get => salvarFiltrosVisivel;
            private set
            {
                if (salvarFiltrosVisivel == value)
                    return;

                salvarFiltrosVisivel = value;
                OnPropertyChanged(nameof(SalvarFiltrosVisivel));
            }
        }

        public string SalvarFiltrosDescricao
        {
            get => _salvarFiltrosDescricao;
            private set
            {
                if (string.Equals(_salvarFiltrosDescricao, value, StringComparison.Ordinal))
                    return;

                _salvarFiltrosDescricao = value;
                OnPropertyChanged(nameof(SalvarFiltrosDescricao));
            }
        }

        /// <summary>
        /// Falls back to the literal "Seleção" when no item is selected.
        /// </summary>
        public string TextoSelecao => TipoSelecionado?.Texto ?? "Seleção";

        public bool SelecionarFiltrosAtivado
        {
            get => selecionarFiltrosAtivado;
            private set
            {
                if (selecionarFiltrosAtivado == value)
                    return;

                selecionarFiltrosAtivado = value;
                OnPropertyChanged(nameof(SelecionarFiltrosAtivado));
            }
        }

        public bool BotaoDesmarcarVisivel
        {
            get => botaoDesmarcarVisivel;
            private set
            {
                if (botaoDesmarcarVisivel == value)
                    return;

                botaoDesmarcarVisivel = value;
                OnPropertyChanged(nameof(BotaoDesmarcarVisivel));
            }
        }

        public string TituloLegenda
        {
            get => tituloLegenda;
            set
            {
                if (string.Equals(tituloLegenda, value, StringComparison.Ordinal))
                    return;

                tituloLegenda = value;
                OnPropertyChanged(nameof(TituloLegenda));
            }
        }

        public string DescricaoLegenda
        {
            get => descricaoLegenda;
            set
            {
                if (string.Equals(descricaoLegenda, value, StringComparison.Ordinal))
                    return;

                descricaoLegenda = value;
                OnPropertyChanged(nameof(DescricaoLegenda));
            }
        }

        public Tipo TipoAtual
        {
            get => tipoAtual;
            private set
            {
                if (Equals(tipoAtual, value))
                    return;

                tipoAtual = value;
                OnPropertyChanged(nameof(TipoAtual));
            }
        }

        public ConjuntosParams ConjuntosParametros
        {
            get => this._conjuntosParametros;
            private set
            {
                if (Equals(this._conjuntosParametros, value))
                    return;

                this._conjuntosParametros = value;
                OnPropertyChanged(nameof(ConjuntosParametros));
            }
        }

        /// <summary>
        /// Propriedade de controle de binding, indica se a coluna com os
        /// clientes deve ser exibida ou não.
        /// </summary>
        public bool ColunaClienteVisivel
        {
            get => this._colunaClienteVisivel;
            set
            {
                if (this._colunaClienteVisivel == value)
                    return;

                this._colunaClienteVisivel = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal ElementoHeader
        {
            get => _elementoHeader;
            private set
            {
                if (Equals(_elementoHeader, value))
                    return;

                _elementoHeader = value;
                OnPropertyChanged(nameof(ElementoHeader));
            }
        }

        public ColunaTotal ValorHeader
        {
            get => _valorHeader;
            private set
            {
                if (Equals(_valorHeader, value))
                    return;

                _valorHeader = value;
                OnPropertyChanged(nameof(ValorHeader));
            }
        }

        public ColunaTotal ClientesHeader
        {
            get => _clientesHeader;
            private set
            {
                if (Equals(_clientesHeader, value))
                    return;

                _clientesHeader = value;
                OnPropertyChanged(nameof(ClientesHeader));
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public FiltrosView(Database virtualDatabase)
        {
            InitializeComponent();
            // A null database raises ArgumentException rather than ArgumentNullException.
            _virtualDatabase = virtualDatabase ?? throw new ArgumentException("VirtualDatabase obrigatório.", nameof(virtualDatabase));
            // Snapshot taken before any change, so closing without Apply restores exactly these
            // filters.
            _filtrosAoFechar = _virtualDatabase.Filtros.ToList();
            _preferencias = Preferencias.GetPreferencias();
        }

        public FiltrosView(Database virtualDatabase, eTipo tipoAtual) : this(virtualDatabase)
        {
            // Runs after the chained constructor; it is read only when the type list is first
            // built in Window_Loaded.
            _tipoInicial = tipoAtual;
        }

        private async void Window_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // The list is not built yet, so this does a full build. With a preselected type,
                // setting TipoSelecionado already starts a detail load. The explicit call below
                // then cancels that load and replaces it.
                AtualizaTiposExibidos(false);

                await CarregaDetalhesAsync();
                AtualizaBotaoSalvarFiltros();
                // Hidden rather than Collapsed, so the column still takes up its layout space when
                // the database has no value data.
                colunaVendas.Visibility = _virtualDatabase.PossuiValor ? Visibility.Visible : Visibility.Hidden;
                TelemetriaStorage.RegistrarEvento("Janela de adicionar filtro");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Filtros]: Erro ao abrir janela");
                MessageBox.Show("Desculpe, houve um problema ao carregar os filtros.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Dispatches on the selected item: nothing selected hides all three panels, an item
        /// without ConjuntoFiltroID is a data type, and an item with one is a saved set.
        /// </summary>
        private async Task CarregaDetalhesAsync()
        {
            if (TipoSelecionado is null)
            {
                this.PainelConjuntoFiltrosVisivel = false;
                PainelDetalhesVisivel = false;
                PainelFiltrosVisivel = false;
                return;
            }

            if (!TipoSelecionado.ConjuntoFiltroID.HasValue)
            {
                await this.OnTipoSelecionadoChangedInternoAsync();
            }
            else
            {
                OnConjuntoSalvoChange();
            }
        }

        /// <summary>
        /// Loads the entity rows for the selected type on a thread-pool task, then rebuilds the
        /// grid view, column headers, buttons and legend on the UI thread.
        /// </summary>
        private async Task OnTipoSelecionadoChangedInternoAsync()
        {
            Carregando = true;
            PainelFiltrosVisivel = true;
            PainelConjuntoFiltrosVisivel = false;
            TituloLegenda = "";
            DescricaoLegenda = "";

            // Cancelling the previous source marks any in-flight load as stale; its continuation
            // sees the cancelled token and exits without touching the properties.
            _cts.Cancel();
            _cts = new CancellationTokenSource();
            var token = _cts.Token;

            var elementoSelecionado = GetElementoSelecionado();
            if (elementoSelecionado != null && elementoSelecionado.TipoBanco.HasValue)
            {
                // The token passed to Task.Run only prevents the task from starting; a task that
                // is already running finishes, and the check below discards its result.
                var listaCarregada = await Task.Run(() => FiltroItem.GetEntidadeLista(_virtualDatabase, elementoSelecionado.TipoBanco.Value).ToList(), token);
                if (token.IsCancellationRequested)
                    return;

                FiltrosAtuais = listaCarregada;

                // A new list gets a new default view, so a search filter from a previously
                // selected type is not carried over and all rows start visible.
                ListaView = CollectionViewSource.GetDefaultView(FiltrosAtuais);
                FiltrosVisiveis = ListaView.Cast<FiltroItem>().ToImmutableList();

                ElementoHeader = new ColunaTotal(elementoSelecionado.NomeSingular, "");
                ValorHeader = new ColunaTotal("Valor total", "", eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
                ClientesHeader = new ColunaTotal("Clientes", "", eEstiloTotalColuna.Numerico, eCorDestaque.KPI);
            }

            // Resolved even when no entity list was loaded; it becomes null when no Tipo has a
            // matching TipoColuna.
            TipoAtual = _virtualDatabase.Tipos.FirstOrDefault(x => x.TipoColuna == TipoSelecionado?.Elemento?.TipoBanco);

            AtualizaBotaoDesmarcarTodos();
            HabilitaBotaoSelecionarTodos();
            AtualizaDescricaoSelecionados();

            Carregando = false;
            PainelDetalhesVisivel = true;
        }

        /// <summary>
        /// Switches to the saved-set panel, giving it the set's ID, its name and the singular and
        /// plural descriptions of every type.
        /// </summary>
        private void OnConjuntoSalvoChange()
        {
            PainelFiltrosVisivel = false;

            // ToDictionary throws if two entries in Tipos share a TipoColuna, so that column must
            // be unique there.
            ConjuntosParametros = new ConjuntosParams
            {
                ConjuntoID = TipoSelecionado.ConjuntoFiltroID.Value,
                NomeConjunto = TipoSelecionado.Texto,
                DescricoesTipos = _virtualDatabase.Tipos
                    .Select(x => new { x.TipoColuna, x.DescricaoSingular, x.DescricaoPlural })
                    .ToDictionary(x => x.TipoColuna, x => (x.DescricaoSingular, x.DescricaoPlural))
            };

            PainelConjuntoFiltrosVisivel = true;
        }

        private void HabilitaBotaoSelecionarTodos()
        {
            // With no visible rows, Any returns false and the select-all button is disabled.
            SelecionarFiltrosAtivado = FiltrosVisiveis.Any(x => !x.Selecionado);
        }

        /// <summary>
        /// A click on a row toggles its Selecionado flag, saves the type's selections to the
        /// database and refreshes both lists.
        /// </summary>
        private async void datagridDetalhes_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (!(sender is DataGrid dataGrid))
                return;

            // The UnselectAll at the end raises this handler again with no selected value; this
            // check ends that second call.
            if (dataGrid.SelectedValue is null)
                return;

            if (!(dataGrid.SelectedValue is FiltroItem filtroSelecionado))
                return;

            filtroSelecionado.Selecionado = !filtroSelecionado.Selecionado;

            dataGrid.Items.Refresh();
            await AtualizaFiltrosSelecionadosAsync();
            AtualizaTiposExibidos(false);
            ListTipos.Items.Refresh();
            // Clearing the grid selection lets a second click on the same row fire
            // SelectionChanged again and toggle it back.
            dataGrid.UnselectAll();
        }

        /// <summary>
        /// Rewrites the filters of the selected type only: it removes every filter of that type and
        /// adds back one per selected row.
        /// </summary>
        private async Task AtualizaFiltrosSelecionadosAsync()
        {
            IElemento? elementoSelecionado = GetElementoSelecionado();
            if (elementoSelecionado is null)
                return;

            eTipo? tipoColunaSelecionada = elementoSelecionado.TipoBanco;
            await _virtualDatabase.RemoveFiltrosAsync(filtro => filtro.Tipo == tipoColunaSelecionada);

            // All of FiltrosAtuais is used, not just the visible rows, so selections hidden by the
            // search stay saved. For example, three selected rows with one hidden by the search
            // still produce three filters.
            var filtrosSelecionados = FiltrosAtuais.Where(f => f.Selecionado).Select(f => new Filtro(f.Entidade.Tipo, f.Entidade.ID, f.Entidade.Nome));
            await _virtualDatabase.AdicionaFiltrosAsync(filtrosSelecionados);

            AtualizaBotaoSalvarFiltros();
            AtualizaBotaoDesmarcarTodos();
            HabilitaBotaoSelecionarTodos();

            AtualizaDescricaoSelecionados();
        }

        private void AtualizaBotaoSalvarFiltros()
        {
            // Counts the filters of every type in the database, not only those of the current
            // type.
            var qtdeFiltros = _virtualDatabase.Filtros.Count();
            // For example, one filter hides the button, and three filters show it with the text
            // "Salvar 3 filtros selecionados".
            this.SalvarFiltrosVisivel = qtdeFiltros >= 2;
            this.SalvarFiltrosDescricao = $"Salvar {qtdeFiltros} filtros selecionados";
        }

        /// <summary>
        /// Builds the legend shown above the grid: a count phrase, with the word ending matched to
        /// the type's grammatical gender, and a comma-separated list of the selected names.
        /// </summary>
        private void AtualizaDescricaoSelecionados()
        {
            if (this.TipoSelecionado?.Elemento is null)
                return;

            var selecionados = FiltrosAtuais.Where(x => x.Selecionado).ToList();
            var qtdeSelecionados = selecionados.Count;
            if (qtdeSelecionados == 0)
            {
                this.TituloLegenda = "";
                this.DescricaoLegenda = "";
                return;
            }

            var tipoSelecionado = _virtualDatabase.Tipos.FirstOrDefault(x => x.TipoColuna == this.TipoSelecionado.Elemento.TipoBanco);
            if (tipoSelecionado == null)
                return;

            var genero = tipoSelecionado.Genero == eGenero.Masculino ? "o" : "a";
            // N0 formats with the current culture's group separator. For example, a masculine type
            // gives "1 <singular> selecionado", and 1500 feminine rows give "1,500 <plural>
            // selecionadas" under an en-US culture.
            this.TituloLegenda = qtdeSelecionados == 1 ? $"1 {tipoSelecionado.DescricaoSingular.ToLower()} selecionad{genero}" : $"{qtdeSelecionados:N0} {tipoSelecionado.DescricaoPlural.ToLower()} selecionad{genero}s";
            this.DescricaoLegenda = string.Join(", ", selecionados.Select(x => x.Entidade.Nome));
        }

        private void AtualizaBotaoDesmarcarTodos()
        {
            // Counts only visible rows, so the deselect button disappears when every selected row
            // is hidden by the search.
            BotaoDesmarcarVisivel = FiltrosVisiveis.Any(x => x.Selecionado);
        }

        private void AplicarFiltros_Click(object sender, RoutedEventArgs e)
        {
            // Takes the current filters as the new snapshot, so the unload handler writes them
            // back instead of the initial ones.
            _filtrosAoFechar = _virtualDatabase.Filtros.ToList();
            _atualizarDadosAoFechar = true;
            Close();
        }

        /// <summary>
        /// Sets every currently visible row to the given state, then saves and refreshes exactly as
        /// a single toggle does.
        /// </summary>
        private async Task SelecaoTodos(bool selecao)
        {
            // IDs are collected from the visible snapshot and used to find the matching rows in
            // the full list. Rows hidden by the search keep their state.
            var idsFiltrados = FiltrosVisiveis.Select(x => x.Entidade.ID).ToArray();
            foreach (var filtro in FiltrosAtuais)
            {
                if (idsFiltrados.Contains(filtro.Entidade.ID))
                    filtro.Selecionado = selecao;
            }

            gridDetalhes.Items.Refresh();
            await AtualizaFiltrosSelecionadosAsync();
            AtualizaTiposExibidos(false);
        }

        /// <summary>
        /// Applies the search text to the entity grid: each FiltroItem is matched on its name and
        /// its Observacoes, and any other item type is always kept.
        /// </summary>
        private void textoBusca_BuscaAtualizada(object sender, EventArgs e)
        {
            var busca = new BuscaHelper(BuscaFiltros.Valor);
            // Assigning Filter refreshes the view at once, so the cast on the next statement
            // already sees only the matching rows.
            ListaView.Filter = item =>
            {
                if (!(item is FiltroItem filtroItem))
                    return true;

                return busca.EhVisivel(filtroItem.Entidade.Nome, filtroItem.Observacoes);
            };

            FiltrosVisiveis = ListaView.Cast<FiltroItem>().ToImmutableList();

            AtualizaBotaoDesmarcarTodos();
            HabilitaBotaoSelecionarTodos();
        }

        private IElemento? GetElementoSelecionado()
        {
            if (TipoSelecionado is null)
                return null;

            return TipoSelecionado.Elemento;
        }

        /// <summary>
        /// Clears every filter and writes back the snapshot. Without Apply, this undoes all changes
        /// made while the window was open.
        /// </summary>
        private async void WindowNoMinimize_Unloaded(object sender, RoutedEventArgs e)
        {
            await _virtualDatabase.RemoveTodosOsFiltrosAsync(false);
            await _virtualDatabase.AdicionaFiltrosAsync(_filtrosAoFechar, _atualizarDadosAoFechar);
        }

        /// <summary>
        /// Atualiza a lista de tipos para exibição dependendo da busca
        /// e caso não tenha sido carregado, carrega do zero.
        /// </summary>
        /// <param name="forcaCarregamentoCompleto">Força atualização da lista de filtros</param>
        public void AtualizaTiposExibidos(bool forcaCarregamentoCompleto)
        {
            // Builds the full list: data element types first, then saved sets, combined with
            // Union, which drops duplicates using SuperListboxItem's equality.
            void CarregaTipos()
            {
                var filtros = GetFiltrosDados();
                var conjuntos = GetConjuntosFiltro();
                var tipos = filtros.Union(conjuntos);
                TiposExibidos = new ObservableCollection<SuperListboxItem>(tipos);

                // Após filtro exibido, checa se foi solicitado selecionar a coluna inicial
                if (!this._tipoInicial.HasValue)
                    return;

                // Also runs on every forced rebuild, for example after a set is saved or deleted,
                // so the initial type is selected again unless a caller sets TipoSelecionado
                // afterwards.
                TipoSelecionado = TiposExibidos.FirstOrDefault(tipo => tipo.Elemento?.TipoBanco == this._tipoInicial);
                ListTipos.ScrollIntoView(TipoSelecionado);
            }

            // Busca os filtros dados no buffer
            IEnumerable<SuperListboxItem> GetFiltrosDados()
            {
                // Only elements the user can access and that allow data filters are listed; MesAno
                // and VendedorContato are always excluded.
                return ElementoFactory.GetElementos(_virtualDatabase)
                    .Where(elemento => elemento.PossuiAcesso && elemento.PermiteFiltroDados && elemento.TipoBanco != eTipo.MesAno && elemento.TipoBanco != eTipo.VendedorContato)
                    .Select(elemento => new SuperListboxItem(elemento.NomePlural, elemento.CategoriaElemento.GetDescription(), elemento, elemento.Icone));
            }

            // Busca os conjuntos de filtros disponíveis
            IEnumerable<SuperListboxItem> GetConjuntosFiltro()
            {
                var conjuntoFiltrosServices = new ConjuntoFiltrosServices(_preferencias);

                // The "Filtros salvos" category text is compared elsewhere to tell saved sets
                // apart; the extra value shown is the number of values in the set.
                return conjuntoFiltrosServices.GetAll().Select(conjunto => new SuperListboxItem(conjunto.Nome, "Filtros salvos", conjunto.ID, (ImageSource)FindResource("IconeFiltrosSalvos"), new[] { conjunto.Valores.Count.ToString() }));
            }

            // Updates each item's Valores with the values of the current database filters of that
            // item's type, so the list shows what is selected per type.
            void AtualizaTipos()
            {
                if (TiposExibidos is null)
                    return;

                foreach (var tipoExibido in TiposExibidos)
                {
                    tipoExibido.Valores = new ObservableCollection<string>(_virtualDatabase.Filtros.Where(filtro => filtro.Tipo == tipoExibido.Elemento?.TipoBanco)
                                                                                                    .Select(tipo => tipo.Valor));
                }
            }

            // The full rebuild runs only the first time or when forced; otherwise the existing
            // items are kept and only their Valores are refreshed.
            if (TiposExibidos is null || forcaCarregamentoCompleto)
                CarregaTipos();

            AtualizaTipos();
        }

        private void SalvarFiltros_Click(object sender, RoutedEventArgs e)
        {
            // With no filters in the database, there is nothing to save and no dialog is shown.
            if (!_virtualDatabase.Filtros.Any())
                return;

            var frm = new NovoConjuntoFiltrosView(_virtualDatabase);
            frm.ShowDialog(this);

            if (frm.ConjuntoCriado is not null)
            {
                // The new set is added to the preferences list before the forced rebuild, so
                // GetConjuntosFiltro includes it.
                _preferencias.Filtros_Conjuntos.Add(frm.ConjuntoCriado);
                AtualizaTiposExibidos(true);

                // Selecting the new set opens the saved-set panel for it.
                TipoSelecionado = TiposExibidos.FirstOrDefault(tipo => tipo.Categoria == "Filtros salvos" && tipo.ConjuntoFiltroID == frm.ConjuntoCriado.ID);

                // Rola a lista para permitir ver o filtro adicionado pelo usuário
                var border = (Border)VisualTreeHelper.GetChild(ListTipos, 0);
                // Relies on the list's template having a Border as its first visual child with a
                // ScrollViewer inside it; another template would make these casts throw.
                var scrollViewer = (ScrollViewer)VisualTreeHelper.GetChild(border, 0);
                // Saved sets come after the data types, so the new set is near the bottom of the
                // list.
                scrollViewer.ScrollToBottom();
            }
        }

        private async void DesmarcarSelecoes_Click(object sender, RoutedEventArgs e)
        {
            await SelecaoTodos(false);
        }

        /// <summary>
        /// Filter for the type list's CollectionViewSource: saved sets are matched on their trimmed
        /// name, and data types on NomeSingular, not on the plural text shown. Both comparisons
        /// ignore case.
        /// </summary>
        private void CollectionViewSource_Filter(object sender, FilterEventArgs e)
        {
            bool IsMatch(SuperListboxItem item, string textoBusca)
            {
                if (item.Categoria.Equals("Filtros salvos", StringComparison.InvariantCultureIgnoreCase))
                    return item.Texto.Trim().Contains(textoBusca, StringComparison.InvariantCultureIgnoreCase);

                return item.Elemento?.NomeSingular.Contains(textoBusca, StringComparison.InvariantCultureIgnoreCase) ?? false;
            }

            try
            {
                // An item of another type returns early and keeps the default Accepted value, so
                // it stays visible.
                if (!(e.Item is SuperListboxItem tipoItem))
                    return;

                // Any exception is swallowed and Accepted keeps its default of true, so the item
                // stays visible.
                e.Accepted = IsMatch(tipoItem, BuscaTipos.Texto.Text);
            }
            catch
            {
            }
        }

        private void BuscaTipos_BuscaAtualizada(object sender, EventArgs e)
        {
            // Does nothing unless the list's source is a ListCollectionView; Refresh runs
            // CollectionViewSource_Filter again on every item.
            if (!(ListTipos.ItemsSource is ListCollectionView listCollectionView))
                return;

            listCollectionView.Refresh();
        }

        private void Modulo_SourceInitialized(object sender, EventArgs e)
        {
            // Runs before the window is first shown, so the stored size is applied before any
            // layout.
            void EscureceTelaPrincipal()
            {
                if (!(Application.Current.MainWindow is frmMain telaPrincipal))
                    return;

                telaPrincipal.JanelaFilhaVisivel = true;
            }

            Carrega_Banner();
            EscureceTelaPrincipal();
        }

        private void Modulo_Closing(object sender, CancelEventArgs e)
        {
            void SalvarTamanhoDaJanela()
            {
                try
                {
                    // Fetches the preferences again rather than using _preferencias; a failure is
                    // only logged, so closing always continues.
                    IPreferencias preferencias = Preferencias.GetPreferencias();
                    preferencias.Filtros_TamanhoJanela = new TamanhoJanela { Altura = Height, Largura = Width };
                    preferencias.Salvar();
                }
                catch (Exception ex)
                {
                    Log.Warning(ex, "[Filtros]: Erro ao salvar tamanho da janela");
                }
            }

            void ClareiaTelaPrincipal()
            {
                if (!(Application.Current.MainWindow is frmMain telaPrincipal))
                    return;

                telaPrincipal.JanelaFilhaVisivel = false;
            }

            SalvarTamanhoDaJanela();
            ClareiaTelaPrincipal();
        }

        private async void SelecionarTodos_Clicked(object sender, EventArgs e)
        {
            await SelecaoTodos(true);
        }

        /// <summary>
        /// Restores the stored size, limited to the working area minus 50 pixels on each axis, and
        /// centres the window; with no stored size it uses 800×600 centred on the screen.
        /// </summary>
        private void Carrega_Banner()
        {
            try
            {
                IPreferencias preferencias = Preferencias.GetPreferencias();

                TamanhoJanela? tamanhoPreferencias = preferencias.Filtros_TamanhoJanela;
                if (!tamanhoPreferencias.HasValue)
                {
                    Width = 800;
                    Height = 600;
                    WindowStartupLocation = WindowStartupLocation.CenterScreen;
                    return;
                }

                Rect workingArea = SystemParameters.WorkArea;
                double larguraMaxima = workingArea.Width - 50;
                double alturaMaxima = workingArea.Height - 50;

                // For example, a 1920×1040 work area and a stored size of 2000×900 give a width of
                // 1870 and a height of 900, which sets Left to 25 and Top to 70.
                Width = tamanhoPreferencias.Value.Largura <= larguraMaxima ? tamanhoPreferencias.Value.Largura : larguraMaxima;
                Height = tamanhoPreferencias.Value.Altura <= alturaMaxima ? tamanhoPreferencias.Value.Altura : alturaMaxima;
                WindowStartupLocation = WindowStartupLocation.Manual;

                Top = (SystemParameters.WorkArea.Height - Height) / 2;
                Left = (SystemParameters.WorkArea.Width - Width) / 2;
            }
            catch (Exception ex)
            {
                Log.Warning(ex, "[Filtros]: Erro ao carregar tamanho da janela");
            }
        }

        /// <summary>
        /// Adds the filters of the chosen saved set to the database, refreshes the type list,
        /// reports the set's size and then clears the selection, which hides all detail panels.
        /// </summary>
        private async void ConjuntoAplicado(object sender, ConjuntoAplicadoEventArgs e)
        {
            var conjuntoID = e.ConjuntoID;

            var conjuntoFiltrosServices = new ConjuntoFiltrosServices(this._preferencias);
            var conjuntoFiltro = conjuntoFiltrosServices.Get(conjuntoID);

            var filtros = conjuntoFiltro.GetFiltros(this._virtualDatabase);

            await this._virtualDatabase.AdicionaFiltrosAsync(filtros, false);

            AtualizaTiposExibidos(false);
            this.ListTipos.Items.Refresh();
            await this.AtualizaFiltrosSelecionadosAsync();

            // The message counts the values stored in the set, not how many filters the database
            // actually received.
            QtdeFiltrosDialog(conjuntoFiltro);

            TipoSelecionado = null;
        }

        private static void QtdeFiltrosDialog(ConjuntoFiltros conjuntoFiltro)
        {
            var qtdeFiltros = conjuntoFiltro.Valores.Count;
            // Uses the singular form only for a count of exactly one; zero and any larger count
            // use the plural.
            MessageBox.Show(qtdeFiltros == 1 ? "1 filtro selecionado." : $"{qtdeFiltros} filtros selecionados.", "Filtros", MessageBoxButton.OK, MessageBoxImage.Information);
        }

        private void ConjuntoExcluido(object sender, EventArgs e)
        {
            // Only a selected saved set can be deleted; for a data type or no selection, this does
            // nothing.
            if (TipoSelecionado == null || !TipoSelecionado.ConjuntoFiltroID.HasValue)
                return;

            if (MessageBox.Show("Deseja realmente excluir o conjunto de filtros selecionado?", "Excluir conjunto de filtros",
                    MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
                return;

            var conjuntoFiltrosServices = new ConjuntoFiltrosServices(_preferencias);
            conjuntoFiltrosServices.Delete(TipoSelecionado.ConjuntoFiltroID.Value);

            // The selection is cleared before the forced rebuild, so the deleted set is no longer
            // referenced while the list is rebuilt.
            TipoSelecionado = null;
            AtualizaTiposExibidos(true);
        }

        #region Nativo
        protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            // CallerMemberName fills in the calling property's name when no name is passed.
            OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// The handler is copied to a local first, so a subscriber leaving between the null check
        /// and the call cannot cause a NullReferenceException.
        /// </summary>
        protected void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
        { var handler = PropertyChanged; if (handler != null) { handler(this, eventArgs); } }
        #endregion
    }
}
