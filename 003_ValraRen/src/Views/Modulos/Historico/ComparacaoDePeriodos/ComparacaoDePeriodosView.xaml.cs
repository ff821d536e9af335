/*
 * Shows, for each entity of a chosen selection type, a chosen value over two date periods side by
 * side, with the evolution percentage and the difference between them. Changing the selection
 * type, the value type or either period calls Atualiza, which aggregates through EvolucaoServices
 * on a worker thread and then fills the column headers (FormataColunas) and the bound row list
 * (PreencheTabela). None of these changes refreshes anything until the Loaded handler has restored
 * the saved types, set both calendars and finished its first refresh. Selected rows become quick
 * filters raised to the host, and the user's export permission turns sharing on or off.
 */
using ClosedXML.Excel;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.VirtualDatabase.Model;
using ValraRen.Views.Controls.CalendarMenu3;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using Serilog;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Linq;
using static ValraRen.Helpers.ExcelHelpers;
using static ValraRen.Helpers.Extensions.DataGridExtensions;

namespace ValraRen.Views.Modulos.Historico.ComparacaoDePeriodos
{
    /// <summary>
    /// Interaction logic for ComparacaoDePeriodos.xaml
    /// </summary>
    public partial class ComparacaoDePeriodosView : UserControl, IModulo, IDisposable, INotifyPropertyChanged
    {
        #region Parametros
        /// <summary>
        /// Stays false until the Loaded handler finishes without error. The four change handlers
        /// return early while it is false, so restoring preferences and calendars at start-up
        /// triggers no extra refreshes. If loading throws, it is never set and later changes do not
        /// refresh.
        /// </summary>
        bool _carregado = false;
        /// <summary>
        /// Counts the refreshes started; only the latest one fills the table and headers.
        /// </summary>
        volatile int _atualizacao;
        /// <summary>
        /// Only the constructor that receives it sets this; the single-argument constructor leaves
        /// it null.
        /// </summary>
        private readonly IConfiguracoesModulo _configuracoesModulo;

        /// <summary>
        /// Display names of the two periods, taken from the calendar events and used in the value
        /// column titles built by FormataColunas.
        /// </summary>
        private string _nomePeriodo1;
        private string _nomePeriodo2;

        bool _permiteCompartilhar;
        /// <summary>
        /// Set only by PermissoesCompartilhamento, from the user's export permission.
        /// </summary>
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
        /// Sharing hooks for the host: export writes the current Lista through SaveExcelFile, and
        /// copy uses the grid's own copy.
        /// </summary>
        public Func<string, Task> CreateExcelFile => SaveExcelFile;
        public Action CopiarConteudo => () => dataGrid.Copiar();
        /// <summary>
        /// Built from the current value and selection elements, with their plural names lowercased.
        /// The setters of TipoValor, TipoSelecao and VirtualDatabase raise its notification because
        /// it depends on all three.
        /// </summary>
        public string NomeModuloCompartilhamento => $"Comparação de {ElementoValor.NomePlural.ToLower()} de {ElementoSelecao.NomePlural.ToLower()} entre períodos";

        Database _virtualDatabase;
        /// <summary>
        /// ElementoSelecao, ElementoValor, NomeModuloCompartilhamento and PossuiResultado are
        /// computed from the database, so this setter raises their notifications as well as its
        /// own.
        /// </summary>
        public Database VirtualDatabase
        {
            get => _virtualDatabase;
            private set
            {
                if (object.Equals(_virtualDatabase, value))
                    return;

                _virtualDatabase = value;
                OnPropertyChanged(nameof(ElementoSelecao));
                OnPropertyChanged(nameof(NomeModuloCompartilhamento));
                OnPropertyChanged(nameof(ElementoValor));
                OnPropertyChanged(nameof(PossuiResultado));
                OnPropertyChanged(nameof(VirtualDatabase));
            }
        }
        Periodo _periodoPermitido;
        /// <summary>
        /// Allowed date range, copied from the database by both constructors.
        /// </summary>
        public Periodo PeriodoPermitido
        {
            get => _periodoPermitido;
            set
            {
                if (object.Equals(_periodoPermitido, value))
                    return;

                _periodoPermitido = value;
                OnPropertyChanged(nameof(PeriodoPermitido));
            }
        }

        Periodo _periodo1;
        /// <summary>
        /// A value that Equals the current one is ignored. Otherwise OnPeriodo1Changed starts a
        /// refresh before the change notification is raised.
        /// </summary>
        public Periodo Periodo1
        {
            get => _periodo1;
            set
            {
                if (object.Equals(_periodo1, value))
                    return;

                _periodo1 = value;
                OnPeriodo1Changed();
                OnPropertyChanged(nameof(Periodo1));
            }
        }

        Periodo _periodo2;
        /// <summary>
        /// Works like Periodo1. FormataColunas treats this period as the current one and Periodo1
        /// as the previous one.
        /// </summary>
        public Periodo Periodo2
        {
            get => _periodo2;
            set
            {
                if (object.Equals(_periodo2, value))
                    return;

                _periodo2 = value;
                OnPeriodo2Changed();
                OnPropertyChanged(nameof(Periodo2));
            }
        }
        List<ItemLista> _lista;
        /// <summary>
        /// Rows bound to the grid. PreencheTabela replaces the whole list on each refresh, and
        /// SaveExcelFile reads it for export.
        /// </summary>
        public List<ItemLista> Lista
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

        #region Tipo dos elementos selecionados
        eTipoSelecao _tipoSelecao = eTipoSelecao.Cliente;
        /// <summary>
        /// Kind of entity that forms the rows. The setter notifies the properties derived from it,
        /// then calls OnTipoSelecaoChanged, which refreshes and saves preferences once loading is
        /// done. Being async void, that call returns at its first await, so this property's own
        /// notification follows right after the refresh starts.
        /// </summary>
        public eTipoSelecao TipoSelecao
        {
            get => _tipoSelecao;
            set
            {
                if (_tipoSelecao == value)
                    return;

                _tipoSelecao = value;
                OnPropertyChanged(nameof(TipoSelecaoEhCliente));
                OnPropertyChanged(nameof(ElementoSelecao));
                OnPropertyChanged(nameof(NomeModuloCompartilhamento));
                OnTipoSelecaoChanged();

                OnPropertyChanged(nameof(TipoSelecao));
            }
        }

        eTipoSelecao _tipoValor = eTipoSelecao.Valor;
        /// <summary>
        /// Kind of value compared per row. It is handled like TipoSelecao: ElementoValor and the
        /// sharing name are re-notified, and OnTipoValorChanged starts a refresh.
        /// </summary>
        public eTipoSelecao TipoValor
        {
            get => _tipoValor;
            set
            {
                if (_tipoValor == value)
                    return;

                _tipoValor = value;
                OnPropertyChanged(nameof(ElementoValor));
                OnPropertyChanged(nameof(NomeModuloCompartilhamento));
                OnTipoValorChanged();

                OnPropertyChanged(nameof(TipoValor));
            }
        }
        public bool TipoSelecaoEhCliente => TipoSelecao == eTipoSelecao.Cliente;
        /// <summary>
        /// Each read builds a new list of selection types that are not to be shown as row choices.
        /// </summary>
        public List<eTipoSelecao> NaoExibirSelecoes => new()
        {
            eTipoSelecao.Pedido,
            eTipoSelecao.ItemDePedido,
        };
        /// <summary>
        /// Value types that are not to be shown as value choices; also a new list on each read.
        /// </summary>
        public List<eTipoSelecao> NaoExibirValores => new()
        {
            eTipoSelecao.TempoDeVidaCliente
        };
        /// <summary>
        /// Both elements are resolved through ElementoFactory on every read, from the current type
        /// and database. They supply the names, totals, formats and column styles used by the table
        /// and headers.
        /// </summary>
        public IElementoFiltro ElementoSelecao => ElementoFactory.GetElementoFiltro(TipoSelecao, this.VirtualDatabase);
        public IElemento ElementoValor => ElementoFactory.GetElemento(TipoValor, this.VirtualDatabase);
        #endregion

        /// <summary>
        /// Formatter for the chart legend, taken from ElementoValor.FormatoTotal at the start of
        /// each refresh.
        /// </summary>
        Func<double, string> _formatLegendaGrafico;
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

        /// <summary>
        /// IncludeHeader when export is permitted and None otherwise; set by
        /// PermissoesCompartilhamento.
        /// </summary>
        DataGridClipboardCopyMode _tipoCopiaDatagrid;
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
        bool _colunaPercentualVisivel;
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

        /// <summary>
        /// Column style from ElementoValor, set by FormataColunas together with EstiloTotalColuna.
        /// </summary>
        Style _estiloColunaTotal;
        public Style EstiloColunaTotal
        {
            get => _estiloColunaTotal;
            set
            {
                if (object.Equals(_estiloColunaTotal, value))
                    return;

                _estiloColunaTotal = value;
                OnPropertyChanged(nameof(EstiloColunaTotal));
            }
        }

        eEstiloTotalColuna _estiloTotalColuna;
        public eEstiloTotalColuna EstiloTotalColuna
        {
            get => _estiloTotalColuna;
            set
            {
                if (_estiloTotalColuna == value)
                    return;

                _estiloTotalColuna = value;
                OnPropertyChanged(nameof(EstiloTotalColuna));
            }
        }

        /// <summary>
        /// False until the first PreencheTabela completes; nothing shown here sets it back to
        /// false.
        /// </summary>
        bool _gridVisivel;
        public bool GridVisivel
        {
            get => _gridVisivel;
            set
            {
                if (_gridVisivel == value)
                    return;

                _gridVisivel = value;
                OnPropertyChanged(nameof(GridVisivel));
            }
        }
        /// <summary>
        /// Set by UserControl_SizeChanged from the control's actual width.
        /// </summary>
        bool _legendaVisivel;
        public bool LegendaVisivel
        {
            get => _legendaVisivel;
            set
            {
                if (_legendaVisivel == value)
                    return;

                _legendaVisivel = value;
                OnPropertyChanged(nameof(LegendaVisivel));
            }
        }

        /// <summary>
        /// Header cells, each with a title and a total, one per grid column. FormataColunas
        /// rebuilds all five on each refresh.
        /// </summary>
        ColunaTotal _entidadeHeader;
        public ColunaTotal EntidadeHeader
        {
            get => _entidadeHeader;
            set
            {
                if (object.Equals(_entidadeHeader, value))
                    return;

                _entidadeHeader = value;
                OnPropertyChanged(nameof(EntidadeHeader));
            }
        }
        ColunaTotal _valor1Header;
        public ColunaTotal Valor1Header
        {
            get => _valor1Header;
            set
            {
                if (object.Equals(_valor1Header, value))
                    return;

                _valor1Header = value;
                OnPropertyChanged(nameof(Valor1Header));
            }
        }
        ColunaTotal _valor2Header;
        public ColunaTotal Valor2Header
        {
            get => _valor2Header;
            set
            {
                if (object.Equals(_valor2Header, value))
                    return;

                _valor2Header = value;
                OnPropertyChanged(nameof(Valor2Header));
            }
        }
        ColunaTotal _evolucaoHeader;
        public ColunaTotal EvolucaoHeader
        {
            get => _evolucaoHeader;
            set
            {
                if (object.Equals(_evolucaoHeader, value))
                    return;

                _evolucaoHeader = value;
                OnPropertyChanged(nameof(EvolucaoHeader));
            }
        }
        ColunaTotal _diferencaHeader;
        public ColunaTotal DiferencaHeader
        {
            get => _diferencaHeader;
            set
            {
                if (object.Equals(_diferencaHeader, value))
                    return;

                _diferencaHeader = value;
                OnPropertyChanged(nameof(DiferencaHeader));
            }
        }

        public eModulo TipoModulo => eModulo.ComparacaoDePeriodos;
        public string Nome => "Comparação de Períodos";
        /// <summary>
        /// Looked up from resources on every read; FindResource throws if the key is missing.
        /// </summary>
        public System.Windows.Media.ImageSource Icone => (System.Windows.Media.ImageSource)FindResource("IconeComparacaoPeriodos");
        public bool PermiteFiltros => true;
        public bool PermiteData => false;

        bool _telaCheia;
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

        bool _estaProcessando;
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

        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosRapidosAlterados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;
        public event PropertyChangedEventHandler PropertyChanged;
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosSelecionadosAlterados;
        public event EventHandler DadosAtualizados;
        public event EventHandler<NavegarModuloEventArgs> NavegarParaModulo;

        public bool PermiteBusca => false;

        double _larguraMinimaTelaGrande = 800;
        bool _telaGrande;
        public bool TelaGrande
        {
            get => _telaGrande;
            set
            {
                if (_telaGrande == value)
                    return;

                _telaGrande = value;
                OnPropertyChanged(nameof(TelaGrande));
            }
        }

        /// <summary>
        /// True when there is no database, so the no-result state applies only to a loaded database
        /// without sales.
        /// </summary>
        public bool PossuiResultado => VirtualDatabase == null || VirtualDatabase.Vendas.Any();

        public double LarguraMinimaTelaGrande
        {
            get => _larguraMinimaTelaGrande;
            set
            {
                if (_larguraMinimaTelaGrande == value)
                    return;

                _larguraMinimaTelaGrande = value;
                OnPropertyChanged(nameof(LarguraMinimaTelaGrande));
            }
        }

        #endregion

        #region Construtor
        /// <summary>
        /// The database must not be null, because its PeriodoPermitido is read here.
        /// </summary>
        public ComparacaoDePeriodosView(Database database)
        {
            InitializeComponent();
            VirtualDatabase = database;
            PeriodoPermitido = database.PeriodoPermitido;
        }
        /// <summary>
        /// Same as the other constructor, and also keeps the module settings.
        /// </summary>
        public ComparacaoDePeriodosView(Database database, IConfiguracoesModulo configuracoesModulo)
        {
            InitializeComponent();
            VirtualDatabase = database;
            PeriodoPermitido = database.PeriodoPermitido;

            this._configuracoesModulo = configuracoesModulo;
        }
        #endregion

        #region Eventos
        /// <summary>
        /// Order matters here. Saved types and default calendar ranges are applied while _carregado
        /// is still false, so their change handlers skip refreshing. Then one refresh runs, sharing
        /// permissions are set, and only after that can changes refresh. Any failure is logged and
        /// shown in a message box instead of escaping the async void handler.
        /// </summary>
        async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            Log.Information($"[Comparação de períodos]: Iniciando...");
            try
            {
                CarregaTipos();
                CarregaCalendarios();
                await Atualiza();
                PermissoesCompartilhamento();

                _carregado = true;
                TelemetriaStorage.RegistrarEvento("Comparação de Períodos");
                Log.Information($"[Comparação de períodos]: Carregado com sucesso");
            }
            catch (Exception ex)
            {
                Log.Error(ex, $"[Comparação de períodos]: Erro");
                MessageBox.Show("Desculpe, ocorreu um problema ao abrir essa tela.\n\nPor favor, tente novamente.", "Erro ao abrir módulo", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                Log.Information($"[Comparação de períodos]: Finalizado");
            }
        }

        /// <summary>
        /// Refreshes, then saves the types as preferences. If the refresh throws, the preference is
        /// not saved and the error is logged and shown. As an async void method, it must catch
        /// here, because the setter that calls it cannot observe the exception.
        /// </summary>
        public async void OnTipoSelecaoChanged()
        {
            try
            {
                if (!_carregado)
                    return;

                await Atualiza();
                SalvaPreferencias();
            }
            catch (Exception ex)
            {
                Log.Error(ex, $"[Comparação de períodos]: Erro");
                MessageBox.Show("Houve um erro ao carregar o relatório. Se o problema persistir, recomendamos reinstalar o Cyreren.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
        /// <summary>
        /// Same flow as OnTipoSelecaoChanged, triggered by the TipoValor setter.
        /// </summary>
        public async void OnTipoValorChanged()
        {
            try
            {
                if (!_carregado)
                    return;

                await Atualiza();
                SalvaPreferencias();
            }
            catch (Exception ex)
            {
                Log.Error(ex, $"[Comparação de períodos]: Erro");
                MessageBox.Show("Houve um erro ao carregar o relatório. Se o problema persistir, recomendamos reinstalar o Cyreren.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Period changes only refresh. Unlike the type handlers, they save no preferences, so
        /// CarregaCalendarios puts the default ranges back on every load.
        /// </summary>
        public async void OnPeriodo1Changed()
        {
            try
            {
                if (!_carregado)
                    return;

                await Atualiza();
            }
            catch (Exception ex)
            {
                Log.Error(ex, $"[Comparação de períodos]: Erro");
                MessageBox.Show("Houve um erro ao carregar o relatório. Se o problema persistir, recomendamos reinstalar o Cyreren.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        public async void OnPeriodo2Changed()
        {
            try
            {
                if (!_carregado)
                    return;

                await Atualiza();
            }
            catch (Exception ex)
            {
                Log.Error(ex, $"[Comparação de períodos]: Erro");
                MessageBox.Show("Houve um erro ao carregar o relatório. Se o problema persistir, recomendamos reinstalar o Cyreren.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
        #endregion

        #region Preenche tela
        private void PermissoesCompartilhamento()
        {
            // Because of operator precedence, the branch (true == true ? true : false) applies
            // only in demonstration mode, where the result is always true. Otherwise the user's
            // PermiteExportar is used, and a missing user or a null flag yields null.
            var permiteExportar = !SessionSettings.EhDemonstracao ? SessionSettings.Usuario?.PermiteExportar : true == true ? true : false;

            // Only an explicit true counts; null or false turns off both header copy and sharing.
            TipoCopiaDatagrid = permiteExportar == true ? DataGridClipboardCopyMode.IncludeHeader : DataGridClipboardCopyMode.None;
            PermiteCompartilhar = permiteExportar == true ? true : false;
        }

        private void CarregaTipos()
        {
            // These setters run before _carregado is set, so restoring the types starts no
            // refresh.
            var preferencias = Preferencias.GetPreferencias();
            TipoSelecao = preferencias.Evolucao_ComparacaoPeriodos_Tipo;
            TipoValor = preferencias.Evolucao_ComparacaoPeriodos_Valor;

        }

        private void CarregaCalendarios()
        {
            // The default ranges are two consecutive seven-day blocks ending at the last allowed
            // day. With last day D, period 1 runs from D-13 to D-7 and period 2 from D-6 to D.
            Periodo periodoAnterior = new Periodo(VirtualDatabase.PeriodoPermitido.Final.AddDays(-13), VirtualDatabase.PeriodoPermitido.Final.AddDays(-7));
            Periodo periodoAtual = new Periodo(VirtualDatabase.PeriodoPermitido.Final.AddDays(-6), VirtualDatabase.PeriodoPermitido.Final);
            Calendario1.SelecionaData(periodoAnterior.Inicial, periodoAnterior.Final);
            Calendario2.SelecionaData(periodoAtual.Inicial, periodoAtual.Final);
        }

        /// <summary>
        /// Called, and awaited inside try/catch, by the Loaded handler and the four change
        /// handlers.
        /// </summary>
        public async Task Atualiza()
        {
            // The aggregation and table build run off the UI thread. Awaiting the task rethrows
            // any failure into the caller's catch block. A refresh started meanwhile makes this
            // one drop its result.
            var atualizacao = ++_atualizacao;
            await Task.Run(() =>
            {
                FormatLegendaGrafico = ElementoValor.FormatoTotal;
                // ToList runs the whole aggregation on the worker thread before the staleness
                // check, so PreencheTabela gets a finished list.
                var evolucao = EvolucaoServices.GetEvolucaoPeriodos(TipoSelecao, TipoValor, Periodo1, Periodo2, VirtualDatabase).ToList();
                // The check runs once, after aggregation. A newer refresh that starts while
                // PreencheTabela is running does not stop this one from writing.
                if (atualizacao == _atualizacao)
                    PreencheTabela(evolucao);
            });
        }

        /// <summary>
        /// Sets the headers first, then replaces Lista with one row per entity. Amounts equal to
        /// zero show as empty text. Example: Valor1 100 and Valor2 150 give a difference of 50,
        /// shown as "+" followed by the formatted 50. 150 then 100 gives -50 with no "+" added, and
        /// equal values give an empty difference.
        /// </summary>
        private void PreencheTabela(List<(Entidade Entidade, EvolucaoItemComparacao Evolucao)> evolucaoPorEntidade)
        {
            FormataColunas(evolucaoPorEntidade);
            Lista = evolucaoPorEntidade
                .Select(item => (item.Entidade, item.Evolucao, Valor1: Convert.ToDecimal(item.Evolucao.Valor1), Valor2: Convert.ToDecimal(item.Evolucao.Valor2)))
                .Select(item => new ItemLista(
                    entidade: item.Entidade,
                    valor1: item.Evolucao.Valor1,
                    valorFormatado1: item.Valor1 == 0 ? "" : ElementoValor.FormatoTotal((double)item.Valor1),
                    valor2: item.Evolucao.Valor2,
                    valorFormatado2: item.Valor2 == 0 ? "" : ElementoValor.FormatoTotal((double)item.Valor2),
                    evolucao: item.Evolucao.Evolucao,
                    diferenca: item.Valor2 - item.Valor1,
                    diferencaFormatada: item.Valor2 - item.Valor1 == 0 ? "" : (item.Valor2 - item.Valor1 > 0 ? "+" : "") + ElementoValor.FormatoTotal((double)(item.Valor2 - item.Valor1))
                )).ToList();
            GridVisivel = true;
        }

        /// <summary>
        /// Builds the header cells. The entity column shows the row count, the two value columns
        /// show the period totals from ElementoValor.GetTotal, and the evolution and difference
        /// columns compare those totals. With no database it returns and leaves the headers as they
        /// are.
        /// </summary>
        private void FormataColunas(List<(Entidade Entidade, EvolucaoItemComparacao Evolucao)> evolucao)
        {
            if (VirtualDatabase == null)
                return;

            var countEntidades = evolucao.Count;
            // Exactly one entity uses the singular name; any other count, including 0, uses the
            // plural. Both are lowercased.
            var nomeElemento = (countEntidades == 1 ? ElementoSelecao.NomeSingular : ElementoSelecao.NomePlural).ToLower();

            EntidadeHeader = new ColunaTotal(ElementoSelecao.NomeSingular, countEntidades.FormatAsNumeric() + " " + nomeElemento);

            var valor1 = ElementoValor.GetTotal(Periodo1.Inicial, Periodo1.Final);
            var valor1Title = ElementoValor.NomePlural + " em " + _nomePeriodo1;
            // A zero total becomes the text "-", which FormataTotal passes through. Any other
            // total is converted to the element's value type and then formatted.
            var valor1Value = valor1 != 0 ? Convert.ChangeType(valor1, ElementoValor.Type) : "-";
            var valor2 = ElementoValor.GetTotal(Periodo2.Inicial, Periodo2.Final);
            var valor2Title = ElementoValor.NomePlural + " em " + _nomePeriodo2;
            var valor2Value = valor2 != 0 ? Convert.ChangeType(valor2, ElementoValor.Type) : "-";
            // Period 2 is the current value and period 1 the previous one.
            float evolucaoPorPeriodo = CalculadoraKPI.Evolucao(valorAtual: valor2, valorAnterior: valor1);
            // Difference of the totals, period 2 minus period 1. Unlike the period totals, a zero
            // difference is formatted rather than shown as "-".
            var evolucaoValue = Convert.ChangeType((valor2 - valor1), ElementoValor.Type);

            Valor1Header = new ColunaTotal(titulo: valor1Title, total: FormataTotal(valor1Value), estilo: ElementoValor.EstiloTotalColuna, corDestaque: eCorDestaque.Valor);
            Valor2Header = new ColunaTotal(titulo: valor2Title, total: FormataTotal(valor2Value), estilo: ElementoValor.EstiloTotalColuna, corDestaque: eCorDestaque.Valor);
            // Evolution and difference use the percentage total style with KPI highlight. The
            // period totals use the element's own style with value highlight.
            EvolucaoHeader = new ColunaTotal(titulo: "Evolução", total: evolucaoPorPeriodo.FormatAsPercentage(), estilo: eEstiloTotalColuna.Percentual, corDestaque: eCorDestaque.KPI);
            DiferencaHeader = new ColunaTotal(titulo: "Diferença", total: FormataTotal(evolucaoValue), estilo: eEstiloTotalColuna.Percentual, corDestaque: eCorDestaque.KPI);

            EstiloColunaTotal = ElementoValor.GetEstiloColuna();

            EstiloTotalColuna = ElementoValor.EstiloTotalColuna;
        }

        /// <summary>
        /// Header text of a total: "-" stays as is, a number takes the value element's format.
        /// </summary>
        private string FormataTotal(object total) => total is string texto ? texto : ElementoValor.FormatoTotal(Convert.ToDouble(total));
        #endregion

        #region Métodos da interface
        public void Dispose() { }

        /// <summary>
        /// Throws if the grid is missing. Otherwise it converts Lista into a DataTable through the
        /// grid, writes it to caminho, and disposes the table even when writing fails.
        /// </summary>
        private async Task SaveExcelFile(string caminho)
        {
            if (dataGrid == null)
                throw new ArgumentException("Datagrid obrigatório", nameof(dataGrid));

            var dataTable = dataGrid.ToDataTable(Lista);
            try
            {
                await ExcelHelpers.SaveExcelFileAsync(dataTable, caminho);
            }
            finally
            {
                dataTable?.Dispose();
            }
        }
        #endregion

        /// <summary>
        /// Writes the current types into the same two preference fields that CarregaTipos reads.
        /// </summary>
        private void SalvaPreferencias()
        {
            var preferencias = Preferencias.GetPreferencias();
            preferencias.Evolucao_ComparacaoPeriodos_Tipo = TipoSelecao;
            preferencias.Evolucao_ComparacaoPeriodos_Valor = TipoValor;
        }

        /// <summary>
        /// Turns the selected rows into quick filters. Every (ObjetoId, Nome) pair of each row's
        /// entity becomes a Filtro of the selection's database type, and all are flattened into one
        /// list. Nothing is raised when the selection type has no database type or the selected
        /// rows yield no filters, for example after the selection is cleared.
        /// </summary>
        private void dataGrid_SelectionChanged(object sender, System.Windows.Controls.SelectionChangedEventArgs e)
        {
            var tipoBanco = ElementoSelecao.TipoBanco;

            if (tipoBanco != null)
            {
                var filtros = dataGrid.SelectedItems.Cast<ItemLista>()
                .Select(item =>
                {
                    List<Filtro> filtroDataGrid = new List<Filtro>();
                    foreach ((int ObjetoId, string Nome) filtro in item.Entidade.Filtros)
                    {
                        filtroDataGrid.Add(new Filtro(tipoBanco.Value, filtro.ObjetoId, filtro.Nome));
                    }
                    return filtroDataGrid;
                })
                .SelectMany(filtro => filtro).ToList();

                if (filtros.Any())
                    FiltrosRapidosAlterados(this, new FiltrosSelecionadosRelatorioEventArgs(filtros));
            }
        }

        private void MenuCalendario_DataSelecionadaAlterada(object sender, DataAlteradaEventArgs e)
        {

        }

        private void MenuCalendario_NovaAbaRequisitada(object sender, FiltrosNovaAbaEventArgs e)
        {

        }

        /// <summary>
        /// Stores the chosen range, which refreshes through the Periodo1 setter, and the period
        /// name used in the value column title.
        /// </summary>
        private void MenuCalendario1_DataSelecionadaAlterada(object sender, DataAlteradaEventArgs e)
        {
            Periodo1 = new Periodo(e.DataInicial, e.DataFinal);
            _nomePeriodo1 = e.NomePeriodo;
        }

        /// <summary>
        /// Same as for period 1, feeding Periodo2 and the second value column title.
        /// </summary>
        private void MenuCalendario2_DataSelecionadaAlterada(object sender, DataAlteradaEventArgs e)
        {
            Periodo2 = new Periodo(e.DataInicial, e.DataFinal);
            _nomePeriodo2 = e.NomePeriodo;
        }

        /// <summary>
        /// The legend is shown only at widths of 1200 or more.
        /// </summary>
        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            LegendaVisivel = ActualWidth >= 1200;
        }

        /// <summary>
        /// Raises PropertyChanged on the calling thread; with no subscribers, nothing happens.
        /// </summary>
        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
