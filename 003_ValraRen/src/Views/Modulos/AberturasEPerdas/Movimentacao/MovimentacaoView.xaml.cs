/*
 * Tallies client activity history into per-period counts of opened, lost and recovered clients,
 * and shows them in a table and in a LiveCharts chart with three lines and a split balance column.
 * For a selected period, it also lists that period's individual events. On load it reads the
 * period type from preferences, fetches the history through AtividadeService and groups it by
 * period. It then pads every period returned by PeriodoHelpers.GetPeriodosSelecionados with zeros
 * and copies the counts into five observable point collections, which the series hold as their
 * values. Checkbox toggles and hover flags all funnel into VisibilidadeGraficoAlterada, which
 * restyles every series together. Period-type changes only reload once the first load has
 * finished, and a version counter drops detail queries that a newer one has overtaken.
 */
using LiveChartsCore;
using LiveChartsCore.Defaults;
using LiveChartsCore.Kernel;
using LiveChartsCore.Measure;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Drawing;
using LiveChartsCore.SkiaSharpView.Painting;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using Serilog;
using SkiaSharp;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Cliente = ValraRen.Model.Elemento.Cliente;


namespace ValraRen.Views.Modulos.AberturasEPerdas.Movimentacao
{
    public partial class MovimentacaoView : UserControl, IModulo, IDisposable, INotifyPropertyChanged, IRelatorio
    {
        /// <summary>
        /// Alpha byte given to series that are dimmed while another series is hovered. At 10 out of
        /// 255, those series become nearly transparent without being hidden.
        /// </summary>
        private const byte NIVEL_TRANSPARENCIA = 10;
        /// <summary>
        /// Font size used when data labels are shown. Setting DataLabelsSize to 0 is how labels are
        /// hidden throughout this class.
        /// </summary>
        private const double TAMANHO_DATALABEL = 18d;

        /// <summary>
        /// Source of the sales, the clients, and the selected and permitted periods. Every query in
        /// this view reads from this one instance.
        /// </summary>
        private readonly VirtualDatabase.DataModel.Database _virtualDatabase;

        /// <summary>
        /// Set in the finally block of UserControl_Loaded, even when loading failed. Until then,
        /// SeletorAlteradoAsync ignores period-type changes, including the one CarregaPadroes makes
        /// during loading.
        /// </summary>
        private bool _iniciado = false;

        /// <summary>
        /// These collections are created once in IniciaGrafico and kept for the life of the
        /// control. The series hold these same instances as Values, so LoadGrafico edits them in
        /// place and the chart follows.
        /// </summary>
        private ObservableCollection<ObservablePoint> _valoresNovos;
        private ObservableCollection<ObservablePoint> _valoresPerdidos;
        private ObservableCollection<ObservablePoint> _valoresRecuperados;
        /// <summary>
        /// Balance is split across two collections: the positive one keeps Saldo or 0, and the
        /// negative one keeps Saldo when it is below 0, else 0. Each period therefore has a nonzero
        /// bar in at most one of them.
        /// </summary>
        private ObservableCollection<ObservablePoint> _valoresSaldoPositivo;
        private ObservableCollection<ObservablePoint> _valoresSaldoNegativo;

        #region Variáveis

        private bool _carregando = false;
        /// <summary>
        /// One row per selectable period, in the order returned by
        /// PeriodoHelpers.GetPeriodosSelecionados.
        /// </summary>
        private List<MovimentacaoPeriodo> _tabela = new List<MovimentacaoPeriodo>();
        private bool _dataGridVisivel = false;
        private MovimentacaoPeriodo? _periodoSelecionado = null;
        /// <summary>
        /// Starts empty so the detail grid has something to bind to before any period is selected.
        /// </summary>
        private IEnumerable<DetalheMovimentacao> _detalhes = [];
        /// <summary>
        /// Incremented at the start of each CarregaListaDetalhes call. A call that resumes after
        /// its await with a number that no longer matches discards its result.
        /// </summary>
        private int _versaoDetalhes;
        private eTipoSelecao _tipoPeriodo;

        /// <summary>
        /// All four flags start true, so every series is drawn and every activity type is listed at
        /// first.
        /// </summary>
        private bool _novosVisiveis = true;
        private bool _perdidosVisiveis = true;
        private bool _recuperadosVisiveis = true;
        private bool _saldoVisivel = true;

        /// <summary>
        /// Set by the checkbox MouseEnter and MouseLeave handlers. A flag only becomes true when
        /// its series is currently visible.
        /// </summary>
        private bool _novosOver = false;
        private bool _perdidosOver = false;
        private bool _recuperadosOver = false;
        private bool _saldoOver = false;

        /// <summary>
        /// Fixed order: index 0 is the opened line, 1 the lost line, 2 the recovered line, and 3
        /// and 4 are the positive and negative balance columns. The typed accessors below and
        /// VisibilidadeUnicaSerieVisivel depend on that order.
        /// </summary>
        private ISeries[] _series;
        private List<Axis> _xAxes;
        private List<Axis> _yAxes;
        private bool _graficoIniciado = false;

        private ColunaTotal? _periodoHeader;
        private ColunaTotal? _abertosHeader;
        private ColunaTotal? _perdidosHeader;
        private ColunaTotal? _recuperadosHeader;
        private ColunaTotal? _saldoHeader;
        private ColunaTotal? _detalheDataHeader;
        private ColunaTotal? _detalheAtividadeHeader;
        private ColunaTotal? _detalheClienteHeader;

        private bool _permiteCompartilhar;
        private bool _telaCheia;
        private bool _telaGrande;
        private bool _estaProcessando;
        private bool _painelVisivel;
        private bool _painelConfiguracoesVisivel;
        private double _larguraMinimaTelaGrande = 1100d;

        /// <summary>
        /// These casts depend on the order built in IniciaGrafico. Assigning Series an array in
        /// another order makes them throw InvalidCastException.
        /// </summary>
        private LineSeries<ObservablePoint> SerieNovos => (LineSeries<ObservablePoint>)Series[0];
        private LineSeries<ObservablePoint> SeriePerdidos => (LineSeries<ObservablePoint>)Series[1];
        private LineSeries<ObservablePoint> SerieRecuperados => (LineSeries<ObservablePoint>)Series[2];
        private ColumnSeries<ObservablePoint> SerieSaldoPositivo => (ColumnSeries<ObservablePoint>)Series[3];
        private ColumnSeries<ObservablePoint> SerieSaldoNegativo => (ColumnSeries<ObservablePoint>)Series[4];



        public bool Carregando
        {
            get => _carregando; set
            {
                if (_carregando == value) return;
                _carregando = value;
                OnPropertyChanged();
            }
        }
        public VirtualDatabase.DataModel.Database VirtualDatabase => _virtualDatabase;
        public bool DataGridVisivel
        {
            get => _dataGridVisivel; set
            {
                if (_dataGridVisivel == value) return;
                _dataGridVisivel = value;
                OnPropertyChanged();
            }
        }
        /// <summary>
        /// List equality is by reference, so assigning any new list raises PropertyChanged, even
        /// when its contents are the same.
        /// </summary>
        public List<MovimentacaoPeriodo> Tabela { get => _tabela; set { if (Equals(_tabela, value)) return; _tabela = value; OnPropertyChanged(); } }
        public MovimentacaoPeriodo? PeriodoSelecionado
        {
            get => _periodoSelecionado;
            set
            {
                // MovimentacaoPeriodo? exposes HasValue and Value, so the values are compared
                // here. Reselecting an equal row raises nothing and starts no detail reload.
                if (Equals(_periodoSelecionado, value)) return;
                _periodoSelecionado = value;
                // DataGridClientesVisivel is computed from PeriodoSelecionado, so its binding is
                // refreshed here. The detail reload then starts before this property's own
                // notification is raised.
                OnPropertyChanged(nameof(DataGridClientesVisivel));
                // PeriodoSelecionadoAlterado is async void and returns at its first await, so the
                // setter finishes before the details and the DataSelecionada event arrive.
                OnPeriodoSelecionadoChanged();
                OnPropertyChanged();
            }
        }

        public void OnPeriodoSelecionadoChanged()
        {
            PeriodoSelecionadoAlterado();
        }

        public IEnumerable<DetalheMovimentacao> Detalhes { get => _detalhes; set { if (Equals(_detalhes, value)) return; _detalhes = value; OnPropertyChanged(); } }
        public bool DataGridClientesVisivel => PeriodoSelecionado != null;
        /// <summary>
        /// Builds a new single-item list holding eTipoSelecao.Dia on every read.
        /// </summary>
        public List<eTipoSelecao> NaoExibirTiposPeriodo => [eTipoSelecao.Dia];

        public eTipoSelecao TipoPeriodo
        {
            get => _tipoPeriodo; set
            {
                if (_tipoPeriodo == value) return;
                _tipoPeriodo = value;
                // ElementoPeriodo is derived from TipoPeriodo, so its binding is refreshed before
                // the reload begins.
                OnPropertyChanged(nameof(ElementoPeriodo));
                OnTipoPeriodoChanged();
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Returns to the setter at its first await. SeletorAlteradoAsync catches its own
        /// exceptions, so the reload's errors surface as a message box rather than reaching this
        /// caller.
        /// </summary>
        public async void OnTipoPeriodoChanged()
        {
            await SeletorAlteradoAsync(true);
        }

        public IElemento ElementoPeriodo
        {
            // Builds a new element from the factory on every read. MontaCabecalho reads this
            // property up to three times per load.
            get => ElementoFactory.GetElemento(TipoPeriodo, VirtualDatabase);
        }

        public bool NovosVisiveis 
        { 
            get => _novosVisiveis; 
            set 
            {
                if (_novosVisiveis == value)
                    return;

                _novosVisiveis = value;
                // Visibility toggles both restyle the chart and reload the detail list, because
                // TiposAtividadesSelecionados filters the events by these same flags.
                OnNovosVisiveisChanged();
                OnPropertyChanged();
            } 
        }
        public bool PerdidosVisiveis 
        { 
            get => _perdidosVisiveis; 
            set 
            {
                if (_perdidosVisiveis == value)
                    return;

                _perdidosVisiveis = value;
                OnPerdidosVisiveisChanged();
                OnPropertyChanged();
            } 
        }
        public bool RecuperadosVisiveis 
        { 
            get => _recuperadosVisiveis; 
            set 
            {
                if (_recuperadosVisiveis == value)
                    return;

                _recuperadosVisiveis = value;
                OnRecuperadosVisiveisChanged();
                OnPropertyChanged();
            } 
        }
        public bool SaldoVisivel 
        { 
            get => _saldoVisivel; 
            set 
            {
                if (_saldoVisivel == value)
                    return;

                _saldoVisivel = value;
                OnSaldoVisivelChanged();
                OnPropertyChanged();
            } 
        }
        public bool NovosOver 
        { 
            get => _novosOver; 
            set 
            {
                if (_novosOver == value)
                    return;

                _novosOver = value;
                OnNovosOverChanged();
                OnPropertyChanged();
            } 
        }
        public bool PerdidosOver 
        { 
            get => _perdidosOver; 
            set 
            {
                if (_perdidosOver == value)
                    return;

                _perdidosOver = value;
                OnPerdidosOverChanged();
                OnPropertyChanged();
            } 
        }
        public bool RecuperadosOver 
        { 
            get => _recuperadosOver; 
            set 
            {
                if (_recuperadosOver == value)
                    return;

                _recuperadosOver = value;
                OnRecuperadosOverChanged();
                OnPropertyChanged();
            } 
        }
        public bool SaldoOver 
        { 
            get => _saldoOver; 
            set 
            {
                if (_saldoOver == value)
                    return;

                _saldoOver = value;
                OnSaldoOverChanged();
                OnPropertyChanged();
            } 
        }


        /// <summary>
        /// Hover changes only restyle the chart. Unlike the visibility toggles, they never query
        /// the history again.
        /// </summary>
        public void OnNovosOverChanged()
        {
            VisibilidadeGraficoAlterada();
        }

        public void OnPerdidosOverChanged()
        {
            VisibilidadeGraficoAlterada();
        }

        public void OnRecuperadosOverChanged()
        {
            VisibilidadeGraficoAlterada();
        }

        public void OnSaldoOverChanged()
        {
            VisibilidadeGraficoAlterada();
        }


        /// <summary>
        /// Returns to the setter at the first await, while the detail query keeps running.
        /// </summary>
        public async void OnNovosVisiveisChanged()
        {
            await AtividadesSelecionadasAlteradasAsync();
        }

        public async void OnPerdidosVisiveisChanged()
        {
            await AtividadesSelecionadasAlteradasAsync();
        }

        public async void OnRecuperadosVisiveisChanged()
        {
            await AtividadesSelecionadasAlteradasAsync();
        }

        public async void OnSaldoVisivelChanged()
        {
            await AtividadesSelecionadasAlteradasAsync();
        }

        /// <summary>
        /// The chart restyling runs synchronously first, so the toggle shows in the chart before
        /// the history query completes. SaldoVisivel plays no part in TiposAtividadesSelecionados,
        /// so toggling it reloads the same rows.
        /// </summary>
        async Task AtividadesSelecionadasAlteradasAsync()
        {
            VisibilidadeGraficoAlterada();
            await CarregaListaDetalhes();
        }

        public ISeries[] Series
        {
            get => _series;
            set
            {
                if (Equals(_series, value))
                    return;

                _series = value;
                // The typed accessors read through Series, so bindings that target them are
                // refreshed together with it.
                OnPropertyChanged(nameof(SerieNovos));
                OnPropertyChanged(nameof(SeriePerdidos));
                OnPropertyChanged(nameof(SerieRecuperados));
                OnPropertyChanged(nameof(SerieSaldoPositivo));
                OnPropertyChanged(nameof(SerieSaldoNegativo));
                OnPropertyChanged();
            }
        }

        public List<Axis> XAxes
        {
            get => _xAxes;
            set
            {
                if (Equals(_xAxes, value))
                    return;

                _xAxes = value;
                OnPropertyChanged();
            }
        }

        public List<Axis> YAxes
        {
            get => _yAxes;
            set
            {
                if (Equals(_yAxes, value))
                    return;

                _yAxes = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Set true only at the end of a successful UserControl_Loaded run. It stays false if
        /// loading threw.
        /// </summary>
        public bool GraficoIniciado
        {
            get => _graficoIniciado;
            private set
            {
                if (_graficoIniciado == value)
                    return;

                _graficoIniciado = value;
                OnPropertyChanged();
            }
        }

        public ColunaTotal? PeriodoHeader { get => _periodoHeader; set { if (Equals(_periodoHeader, value)) return; _periodoHeader = value; OnPropertyChanged(); } }
        public ColunaTotal? AbertosHeader { get => _abertosHeader; set { if (Equals(_abertosHeader, value)) return; _abertosHeader = value; OnPropertyChanged(); } }
        public ColunaTotal? PerdidosHeader { get => _perdidosHeader; set { if (Equals(_perdidosHeader, value)) return; _perdidosHeader = value; OnPropertyChanged(); } }
        public ColunaTotal? RecuperadosHeader { get => _recuperadosHeader; set { if (Equals(_recuperadosHeader, value)) return; _recuperadosHeader = value; OnPropertyChanged(); } }
        public ColunaTotal? SaldoHeader { get => _saldoHeader; set { if (Equals(_saldoHeader, value)) return; _saldoHeader = value; OnPropertyChanged(); } }
        public ColunaTotal? DetalheDataHeader { get => _detalheDataHeader; set { if (Equals(_detalheDataHeader, value)) return; _detalheDataHeader = value; OnPropertyChanged(); } }
        public ColunaTotal? DetalheAtividadeHeader { get => _detalheAtividadeHeader; set { if (Equals(_detalheAtividadeHeader, value)) return; _detalheAtividadeHeader = value; OnPropertyChanged(); } }
        public ColunaTotal? DetalheClienteHeader { get => _detalheClienteHeader; set { if (Equals(_detalheClienteHeader, value)) return; _detalheClienteHeader = value; OnPropertyChanged(); } }

        public bool PermiteCompartilhar
        {
            get => _permiteCompartilhar; private set
            {
                if (_permiteCompartilhar == value) return;

                _permiteCompartilhar = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Export hooks handed to the host. CreateExcelFile writes Tabela through the grid's
        /// columns, and CopiarConteudo copies the grid content.
        /// </summary>
        public Func<string, Task> CreateExcelFile => SaveExcelFile;
        public Action CopiarConteudo => CopiarConteudoParaAreaDeTransferencia;
        public string NomeModuloCompartilhamento => "Relatório de movimentação de clientes";
        public eModulo TipoModulo => eModulo.Movimentacao;
        public string Nome => "Movimentação de Clientes";

        /// <summary>
        /// FindResource looks the key up in this control's resources and then in the application's
        /// resources, and throws if the key is not found.
        /// </summary>
        public ImageSource Icone => (ImageSource)FindResource("IconeMovimentacao");

        public bool PermiteFiltros => true;
        public bool TelaCheia
        {
            get => _telaCheia; set
            {
                if (_telaCheia == value) return;
                _telaCheia = value;
                OnPropertyChanged();
            }
        }
        public bool TelaGrande
        {
            get => _telaGrande; set
            {
                if (_telaGrande == value) return;
                _telaGrande = value;
                OnPropertyChanged();
            }
        }

        public bool EstaProcessando { get => _estaProcessando; set { if (_estaProcessando == value) return; _estaProcessando = value; OnPropertyChanged(); } }
        public bool PermiteData => true;
        public bool PermiteBusca => false;

        /// <summary>
        /// A missing database counts as having results. Otherwise this is true only when there is
        /// at least one sale.
        /// </summary>
        public bool PossuiResultado => _virtualDatabase == null || _virtualDatabase.Vendas.Any();

        public bool PainelVisivel
        {
            get => _painelVisivel; set
            {
                if (_painelVisivel == value) return;
                _painelVisivel = value;
                OnPropertyChanged();
            }
        }
        public bool PossuiPainel => false;

        public bool PainelConfiguracoesVisivel { get => _painelConfiguracoesVisivel; set { if (_painelConfiguracoesVisivel == value) return; _painelConfiguracoesVisivel = value; OnPropertyChanged(); } }

        public double LarguraMinimaTelaGrande { get => _larguraMinimaTelaGrande; set { if (_larguraMinimaTelaGrande == value) return; _larguraMinimaTelaGrande = value; OnPropertyChanged(); } }

        public event EventHandler<NavegarModuloEventArgs> NavegarParaModulo;
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosRapidosAlterados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;
        public event PropertyChangedEventHandler PropertyChanged;
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosSelecionadosAlterados;
        public event EventHandler DadosAtualizados;

        #endregion

        /// <summary>
        /// The series are built here, so Series is non-null before any binding or Loaded handler
        /// reads it. Axes, data and headers are filled later, in UserControl_Loaded.
        /// </summary>
        public MovimentacaoView(VirtualDatabase.DataModel.Database virtualDatabase, bool permiteExportar)
        {
            InitializeComponent();
            _virtualDatabase = virtualDatabase;
            PermiteCompartilhar = permiteExportar;

            IniciaGrafico();
        }

        /// <summary>
        /// CallerMemberName supplies the calling property's name when no argument is passed.
        /// </summary>
        protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Gradient paint for the point markers. It passes only colors, so the library's default
        /// start and end points apply.
        /// </summary>
        private LinearGradientPaint GetGeometryFill(eTipoMovimentacao tipoMovimentacao, bool transparente)
        {
            return new LinearGradientPaint(GetColors(tipoMovimentacao, transparente));
        }

        /// <summary>
        /// The gradient runs from relative point (0.5, 0) to (0.5, 1), that is top to bottom, so
        /// the line color moves from the first to the last palette color down the chart's height.
        /// </summary>
        private LinearGradientPaint GetStroke(eTipoMovimentacao tipoMovimentacao, bool transparente)
        {
            var linearGradientPaint = new LinearGradientPaint(GetColors(tipoMovimentacao, transparente), new SKPoint(0.5f, 0f), new SKPoint(0.5f, 1f));

            linearGradientPaint.StrokeThickness = 2;
            return linearGradientPaint;
        }

        /// <summary>
        /// Series visibility is set first, because VisibilidadeUnicaSerieVisivel counts IsVisible
        /// to size the labels. Opacity and z-order follow.
        /// </summary>
        private void VisibilidadeGraficoAlterada()
        {
            VisibilidadeSeries();
            VisibilidadeLabels();
            OpacidadeSeries();
            PosicaoSeries();


            #region Funções locais

            //// Exibe a linha e coluna de saldo, caso selecionada.
            void VisibilidadeSeries()
            {
                SerieNovos.IsVisible = NovosVisiveis;
                SeriePerdidos.IsVisible = PerdidosVisiveis;
                SerieRecuperados.IsVisible = RecuperadosVisiveis;
                SerieSaldoPositivo.IsVisible =
                    SerieSaldoNegativo.IsVisible =
                    SaldoVisivel;
            }

            //// Exibe ou oculta o datalabel de acordo com a seleção das linhas e do mouseover.
            void VisibilidadeLabels()
            {
                if (PossuiCheckComMouseOver())
                {
                    VisibilidadeMouseOver();
                }
                else
                {
                    VisibilidadeUnicaSerieVisivel();
                }
            }

            //// Deixa a opacidade das linhas maior caso o mouse esteja em cima de alguma, para em destaque poder ver o datalabel dela.
            void OpacidadeSeries()
            {
                // Any hover dims every other visible line. For example, with PerdidosOver true,
                // the opened and recovered lines get alpha 10 while the lost line keeps its
                // palette alpha. Hidden series keep whatever paint they already had.
                var alguma = NovosOver || PerdidosOver || RecuperadosOver || SaldoOver;

                if (NovosVisiveis)
                {
                    SerieNovos.Stroke = GetStroke(eTipoMovimentacao.Novo, alguma && !NovosOver);
                    SerieNovos.GeometryFill = GetGeometryFill(eTipoMovimentacao.Novo, alguma && !NovosOver);
                }
                if (PerdidosVisiveis)
                {
                    SeriePerdidos.Stroke = GetStroke(eTipoMovimentacao.Perdido, alguma && !PerdidosOver);
                    SeriePerdidos.GeometryFill = GetGeometryFill(eTipoMovimentacao.Perdido, alguma && !PerdidosOver);
                }
                if (RecuperadosVisiveis)
                {
                    SerieRecuperados.Stroke = GetStroke(eTipoMovimentacao.Recuperado, alguma && !RecuperadosOver);
                    SerieRecuperados.GeometryFill = GetGeometryFill(eTipoMovimentacao.Recuperado, alguma && !RecuperadosOver);
                }
                if (SaldoVisivel)
                {
                    // Both balance columns share SaldoOver. They are fully opaque (0xFF) when
                    // balance is hovered or nothing is hovered, and at alpha 10 when some other
                    // series is hovered.
                    SerieSaldoPositivo.Fill = new LinearGradientPaint(
                        new SKColor(32, 191, 85, (byte)(SaldoOver || !alguma ? 0xFF : NIVEL_TRANSPARENCIA)),
                        new SKColor(141, 232, 77, (byte)(SaldoOver || !alguma ? 0xFF : NIVEL_TRANSPARENCIA)),
                        new SKPoint(0.5f, 0),
                        new SKPoint(0.5f, 1)
                    );
                    SerieSaldoNegativo.Fill = new LinearGradientPaint(
                        new SKColor(255, 83, 83, (byte)(SaldoOver || !alguma ? 0xFF : NIVEL_TRANSPARENCIA)),
                        new SKColor(255, 152, 83, (byte)(SaldoOver || !alguma ? 0xFF : NIVEL_TRANSPARENCIA)),
                        new SKPoint(0.5f, 0),
                        new SKPoint(0.5f, 1)
                    );
                }
            }

            //// Traz as linhas para frente, caso o mouse esteja em cima de seu check.
            void PosicaoSeries()
            {
                // Hovered series go to z-index 3, lines otherwise sit at 2 and balance columns at
                // 1. The bars therefore stay behind the lines unless balance is hovered.
                SerieNovos.ZIndex = NovosOver ? 3 : 2;
                SeriePerdidos.ZIndex = PerdidosOver ? 3 : 2;
                SerieRecuperados.ZIndex = RecuperadosOver ? 3 : 2;
                SerieSaldoPositivo.ZIndex =
                SerieSaldoNegativo.ZIndex =
                    SaldoOver ? 3 : 1;
            }

            //// Verifica se alguma série possui o check com mouseover
            bool PossuiCheckComMouseOver()
            {
                return NovosOver || PerdidosOver || RecuperadosOver || SaldoOver;
            }

            //// Caso somente uma série esteja visível (seja uma linha, ou os dois itens de saldo):
            //// Como ela ficou sozinha, podem exibir um tamanho maior para o Datalabel.
            void VisibilidadeUnicaSerieVisivel()
            {
                // With the opened line and balance visible, the count is 3, so every label is
                // hidden. With only balance visible, the count is 2 and both columns are visible,
                // so they get size 18. A single visible line gives a count of 1.
                var quantidadeVisiveis = Series.Count(s => s.IsVisible);
                var possuiApenasSaldoVisivel = quantidadeVisiveis == 1 || (quantidadeVisiveis == 2 && SerieSaldoPositivo.IsVisible && SerieSaldoNegativo.IsVisible); // Só o saldo é 2 séries.

                for (int i = 0; i < Series.Length; i++)
                {
                    // DataLabelsSize is set through the concrete series type, so indices 3 and 4
                    // are cast to column series and indices 0 to 2 to line series.
                    if (i >= 3)
                        ((ColumnSeries<ObservablePoint>)Series[i]).DataLabelsSize = Series[i].IsVisible && possuiApenasSaldoVisivel ? TAMANHO_DATALABEL : 0;
                    else
                        ((LineSeries<ObservablePoint>)Series[i]).DataLabelsSize = Series[i].IsVisible && possuiApenasSaldoVisivel ? TAMANHO_DATALABEL : 0;
                }
            }

            //// Caso o mouse esteja em cima de algum checkbox, os datalabel das linhas em questão devem ser maiores.
            void VisibilidadeMouseOver()
            {
                // While any checkbox is hovered, only the hovered series shows labels, however
                // many series are visible.
                SerieNovos.DataLabelsSize = NovosOver ? TAMANHO_DATALABEL : 0;
                SeriePerdidos.DataLabelsSize = PerdidosOver ? TAMANHO_DATALABEL : 0;
                SerieRecuperados.DataLabelsSize = RecuperadosOver ? TAMANHO_DATALABEL : 0;
                SerieSaldoPositivo.DataLabelsSize =
                SerieSaldoNegativo.DataLabelsSize =
                    SaldoOver ? TAMANHO_DATALABEL : 0;
            }

            #endregion
        }

        /// <summary>
        /// The dictionary is rebuilt on every call, and a movement type other than the three keys
        /// throws KeyNotFoundException. With transparente true, each palette color keeps its RGB
        /// value and gets alpha 10.
        /// </summary>
        private SKColor[] GetColors(eTipoMovimentacao tipoMovimentacao, bool transparente)
        {
            var colors = new Dictionary<eTipoMovimentacao, SKColor[]>()
            {
                {eTipoMovimentacao.Novo, Config.ChartColors.Novos },
                {eTipoMovimentacao.Perdido, Config.ChartColors.Perdidos },
                {eTipoMovimentacao.Recuperado, Config.ChartColors.Recuperados }
            };

            return colors[tipoMovimentacao].Select(color => transparente ? color.WithAlpha(NIVEL_TRANSPARENCIA) : color).ToArray();
        }
        /// <summary>
        /// The collections must exist before the series builders run, because those builders
        /// capture them as Values.
        /// </summary>
        private void IniciaGrafico()
        {
            _valoresNovos = [];
            _valoresPerdidos = [];
            _valoresRecuperados = [];
            _valoresSaldoPositivo = [];
            _valoresSaldoNegativo = [];

            // The lines are added first, then the positive and then the negative balance columns.
            // This produces the index order the Serie accessors cast against.
            var series = 
                GetSeriesLinha().ToList();
            series.Add(GetSeriesSaldoPositivo());
            series.Add(GetSeriesSaldoNegativo());

            Series = [.. series];
        }

        /// <summary>
        /// Each tuple carries a name, a palette key, the starting visibility and a point
        /// collection. The formatter lambdas capture serie.tipo, so each line formats its tooltips
        /// and labels by its own type.
        /// </summary>
        private List<ISeries> GetSeriesLinha()
        {
            (string nome, eTipoMovimentacao tipo, bool visivel, ObservableCollection<ObservablePoint> valores)[] properties =
            [
                ("Abertos", eTipoMovimentacao.Novo, NovosVisiveis, _valoresNovos),
                ("Perdidos", eTipoMovimentacao.Perdido, PerdidosVisiveis, _valoresPerdidos),
                ("Recuperados", eTipoMovimentacao.Recuperado, RecuperadosVisiveis, _valoresRecuperados),
            ];
            // Fill and GeometryStroke are null, so only the line and its filled markers are drawn,
            // with no area below the line.
            return [.. properties.Select(serie => 
            new LineSeries<ObservablePoint>{
                Name = serie.nome,
                Stroke = GetStroke(serie.tipo, false),
                Fill = null,
                GeometryStroke = null,
                GeometryFill = GetGeometryFill(serie.tipo, false),
                LineSmoothness = 0.1,
                DataLabelsPaint = new SolidColorPaint(new SKColor(25, 25, 25)),
                GeometrySize = 10,
                DataLabelsSize = 0, // 0 diz que será ocultado.
                IsVisible = serie.visivel,
                YToolTipLabelFormatter = (tooltip) => GetToolTipValue(serie.tipo, tooltip.Coordinate.PrimaryValue),
                DataLabelsFormatter = (datalabel) => GetDataLabelValue(serie.tipo, datalabel.Coordinate.PrimaryValue),
                ZIndex = 2,
                Values = serie.valores,
            })];
        }

        /// <summary>
        /// Positive balance column. A nonzero value is labeled with a plus sign, for example 4
        /// becomes "+4", and 0 gets an empty label. IgnoresBarPosition keeps the bar centered on
        /// its X value instead of offsetting it beside the other column series, so both balance
        /// series share one slot per period.
        /// </summary>
        private ColumnSeries<ObservablePoint> GetSeriesSaldoPositivo()
        {
            return new ColumnSeries<ObservablePoint>()
            {
                Name = "Saldo",
                Fill = new LinearGradientPaint(
                    new SKColor(32, 191, 85),
                    new SKColor(141, 232, 77),
                    new SKPoint(0.5f, 0),
                    new SKPoint(0.5f, 1)
                ),
                ZIndex = 1,
                Padding = 1,
                MaxBarWidth = 400,
                DataLabelsPaint = new SolidColorPaint(new SKColor(25, 25, 25)),
                DataLabelsSize = 0,
                DataLabelsFormatter = (typedChartPoint) => typedChartPoint.Coordinate.PrimaryValue != 0 ? $"+{typedChartPoint.Coordinate.PrimaryValue}" : "",
                YToolTipLabelFormatter = (tooltip) => "Saldo",
                IgnoresBarPosition = true,
                Values = _valoresSaldoPositivo,
            };
        }

        /// <summary>
        /// Negative balance column. Its values are already below zero, so the label prints them as
        /// they are, for example -3 becomes "-3". Zero gets an empty label.
        /// </summary>
        private ColumnSeries<ObservablePoint> GetSeriesSaldoNegativo()
        {
            return new ColumnSeries<ObservablePoint>()
            {
                Name = "Saldo",
                Fill = new LinearGradientPaint(
                    new SKColor(255, 152, 83),
                    new SKColor(255, 83, 83),
                    new SKPoint(0.5f, 0),
                    new SKPoint(0.5f, 1)
                ),
                ZIndex = 1,
                Padding = 1,
                MaxBarWidth = 400,
                DataLabelsPaint = new SolidColorPaint(new SKColor(25, 25, 25)),
                DataLabelsSize = 0,
                DataLabelsFormatter = (typedChartPoint) => typedChartPoint.Coordinate.PrimaryValue != 0 ? $"{typedChartPoint.Coordinate.PrimaryValue}" : "",
                YToolTipLabelFormatter = (tooltip) => "Saldo",
                IgnoresBarPosition = true,
                Values = _valoresSaldoNegativo,
            };
        }

        /// <summary>
        /// Lost counts are stored as positive numbers and shown with a minus sign: 5 becomes "-5",
        /// and 0 stays "0". For the other types, 3 becomes "+3", and 0 becomes "0" through
        /// ToString.
        /// </summary>
        private string GetDataLabelValue(eTipoMovimentacao tipoMovimentacao, double primaryValue)
        {
            if (tipoMovimentacao == eTipoMovimentacao.Perdido)
            {
                if (primaryValue != 0)
                    return $"-{primaryValue}";

                return "0";
            }

            if (primaryValue > 0)
                return $"+{primaryValue}";
            else if (primaryValue < 0)
                return $"-{primaryValue}";
            else
                return primaryValue.ToString();
        }

        /// <summary>
        /// The singular word is used only for exactly 1: 1 gives "Novo", while 0 or 2 give "Novos".
        /// Any type outside the three gets an empty string.
        /// </summary>
        private string GetToolTipValue(eTipoMovimentacao tipoMovimentacao, double primaryValue)
        {
            return tipoMovimentacao switch
            {
                eTipoMovimentacao.Novo => primaryValue == 1 ? "Novo" : "Novos",
                eTipoMovimentacao.Perdido => primaryValue == 1 ? "Perdido" : "Perdidos",
                eTipoMovimentacao.Recuperado => primaryValue == 1 ? "Recuperado" : "Recuperados",
                _ => ""
            };
        }

        /// <summary>
        /// The order of steps matters here. CarregaPadroes sets TipoPeriodo while _iniciado is
        /// still false, so no second reload starts, and LoadDadosAsync then builds the table with
        /// that type. Errors are logged, registered in telemetry and shown to the user. _iniciado
        /// still becomes true, so a later selector change can try again.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                Log.Information("[Movimentação]: Iniciando...");

                RemoverBotaoCopiarSeNaoHouverPermissaoAdicionalDoCompartilhamento();
                CarregaPadroes();
                await LoadDadosAsync();
                // The detail headers are fixed texts, unlike the period headers that
                // MontaCabecalho builds from the loaded data.
                MontaCabecalhoDetalhe();
                // Reached only when loading succeeded. After an error, the grid stays hidden.
                DataGridVisivel = true;
                GraficoIniciado = true;

                Log.Information("[Movimentação]: Carregado com sucesso");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Movimentação]: Erro");
                TelemetriaStorage.RegistrarErro("Erro ao carregar módulo " + Nome);
                MessageBox.Show("Desculpe, houve um erro ao carregar este módulo", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                _iniciado = true;
                Log.Information("[Movimentação]: Concluído");
                TelemetriaStorage.RegistrarEvento("Movimentação");
            }
        }

        /// <summary>
        /// The CSV is produced from the history grid's contents by the GetCSVFromDatatable
        /// extension.
        /// </summary>
        public string GetCSVContent()
        {
            return dataGridHistorico.GetCSVFromDatatable();
        }

        /// <summary>
        /// Forwards the filter event, then returns early when there are no sales, which leaves the
        /// previous Tabela and chart in place. Otherwise it builds the table, refreshes the chart
        /// and clears the quick filters. Exceptions are logged and rethrown, and Carregando is
        /// reset in finally on every path, including the early return.
        /// </summary>
        public async Task LoadDadosAsync()
        {
            Log.Information("[Carregando movimentação]: Iniciando...");
            try
            {
                // From here on, raising FiltrosSelecionadosAlterados forwards its arguments to
                // FiltrosRapidosAlterados.
                FiltrosSelecionadosAlterados += Visualizacao_FiltrosSelecionadosAlterados;

                if (SemResultados())
                {
                    return;
                }

                Carregando = true;

                Tabela = await GetTabelaAsync();
                LoadGrafico(Tabela);

                // Passing null filters tells listeners that no client is selected after the
                // reload.
                FiltrosRapidosAlterados?.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(null));
                Log.Information("[Carregando movimentação]: Concluído com sucesso");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Carregando movimentação]: Erro");
                throw;
            }
            finally
            {
                Log.Information("[Carregando movimentação]: Finalizado");
                Carregando = false;
            }
        }

        /// <summary>
        /// Same reload as Atualiza. Both simply await LoadDadosAsync.
        /// </summary>
        public async Task AtualizaAsync()
        {
            await LoadDadosAsync();
        }

        /// <summary>
        /// Axes are rebuilt on every load. The X labels are the distinct periods sorted ascending,
        /// while the points use each row's index in the table as their X value.
        /// </summary>
        private void LoadGrafico(List<MovimentacaoPeriodo> tabela)
        {
            var periodos = tabela.Select(x => x.Periodo).Distinct().OrderBy(x => x).ToArray();

            // Propriedades
            XAxes =
            [
                new Axis()
                {
                    // The resources are read as strings and parsed by SKColor.Parse, so they must
                    // hold a color text such as a hex value.
                    Labels = periodos.Select(x => x.ToString()).ToArray(),
                    LabelsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(FindResource("TextoSecundario"))))
                    {
                        FontFamily = FindResource("DemiBold").ToString(),
                        IsAntialias = true
                    },
                    TextSize = 11,
                    LabelsRotation = -15,
                    SeparatorsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda")))),
                }
            ];
            YAxes =
            [
                new Axis()
                {
                    // Axis values are counts of clients: 1 reads "1 cliente", while 0 or 3 read "0
                    // clientes" or "3 clientes".
                    Labeler = (clientes) => clientes == 1 ? "1 cliente" : $"{clientes} clientes",
                    TextSize = 11,
                    LabelsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(FindResource("TextoSecundario"))))
                    {
                        FontFamily = FindResource("Bold").ToString(),
                        IsAntialias = true
                    },
                    SeparatorsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda")))),
                }
            ];

            // Each series takes one column of the table. Balance is split across two series: Saldo
            // 4 gives 4 in the positive series and 0 in the negative one, while Saldo -2 gives 0
            // and -2.
            PreencheSerie(_valoresNovos, tabela, movimentacao => movimentacao.Abertos);
            PreencheSerie(_valoresPerdidos, tabela, movimentacao => movimentacao.Perdidos);
            PreencheSerie(_valoresRecuperados, tabela, movimentacao => movimentacao.Recuperados);
            PreencheSerie(_valoresSaldoPositivo, tabela, movimentacao => movimentacao.Saldo < 0 ? 0 : movimentacao.Saldo);
            PreencheSerie(_valoresSaldoNegativo, tabela, movimentacao => movimentacao.Saldo < 0 ? movimentacao.Saldo : 0);
        }

        /// <summary>
        /// Syncs the collection with the rows in place, so the chart updates rather than being
        /// rebuilt. Existing points get a new Y, missing points are appended with X equal to their
        /// row index, and surplus points are trimmed. For example, 5 points and 3 rows leaves
        /// points 0 to 2 updated and removes points 3 and 4.
        /// </summary>
        private void PreencheSerie(ObservableCollection<ObservablePoint> valores, List<MovimentacaoPeriodo> fonteDeDados, Func<MovimentacaoPeriodo,int?> getValor)
        {
            for (int i = 0; i < fonteDeDados.Count; i++)
            {
                var valor = getValor(fonteDeDados[i]);
                if (i < valores.Count)
                {
                    valores[i].Y = valor;
                }
                else
                {
                    valores.Add(new ObservablePoint(i, valor));
                }
            }

            // Removes from the end, so the points that remain still line up with the rows at the
            // same index.
            while (fonteDeDados.Count < valores.Count)
            {
                valores.RemoveAt(valores.Count - 1);
            }
        }

        /// <summary>
        /// Fetches the history and groups each event's activity type by its period. It counts Novo,
        /// Inativo and Recuperado per group, with Saldo equal to opened plus recovered minus lost:
        /// 3 opened, 1 recovered and 2 lost give Saldo 2. It then emits one row per selected
        /// period. As a side effect, it sets the period headers through MontaCabecalho.
        /// </summary>
        private async Task<List<MovimentacaoPeriodo>> GetTabelaAsync()
        {
            var historicos = await AtividadeService.GetHistoricoElementoAsync(_virtualDatabase.PeriodoPermitido, _virtualDatabase.PeriodoSelecionado, new Cliente(_virtualDatabase), ConfiguracoesAtividade.GetFromPreferences(), Preferencias.GetPreferencias().DesconsiderarDevolucoes);

            // The grouping key comes from PeriodoHelpers.GetPeriodo for each event's date and the
            // current TipoPeriodo. Each group's elements are the activity types alone.
            var agrupamento = historicos.Select(x => (x, Periodo: PeriodoHelpers.GetPeriodo(x.Data, TipoPeriodo, _virtualDatabase)))
                .GroupBy(historicoAtividade => PeriodoHelpers.GetPeriodo(historicoAtividade.Item1.Data, TipoPeriodo, _virtualDatabase), historicoAtividade => historicoAtividade.Item1.TipoAtividade);

            // Each Select wraps the previous anonymous object, so a.a.a.g is the group itself,
            // a.a.a.novos is the opened count, a.a.inativos is the lost count and a.recuperados is
            // the recovered count.
            var resultado = agrupamento.Select(g => new { g, novos = g.Count(atividade => atividade == eTipoAtividade.Novo) })
                .Select(a => new { a, inativos = a.g.Count(atividade => atividade == eTipoAtividade.Inativo) })
                .Select(a => new { a, recuperados = a.a.g.Count(atividade => atividade == eTipoAtividade.Recuperado) })
                .Select(a => new MovimentacaoPeriodo()
                {
                    Periodo = a.a.a.g.Key,
                    Abertos = a.a.a.novos,
                    Perdidos = a.a.inativos,
                    Recuperados = a.recuperados,
                    Saldo = (a.a.a.novos + a.recuperados) - a.a.inativos
                })
                .ToList();

            // The output's order and row count come from this list, not from the history. Periods
            // with no events get a row of zeros, and events in periods outside this list are
            // dropped.
            var periodosPreenchidos = PeriodoHelpers.GetPeriodosSelecionados(TipoPeriodo, _virtualDatabase);
            var resultaPeriodoCompleto = new List<MovimentacaoPeriodo>();

            MontaCabecalho(periodosPreenchidos.Count);

            foreach (var periodo in periodosPreenchidos)
            {
                // When no group matches, every count resolves to 0 through the ?? fallbacks below.
                MovimentacaoPeriodo? movimentacao = resultado.FirstOrDefault(x => x.Periodo.Equals(periodo));

                resultaPeriodoCompleto.Add(new MovimentacaoPeriodo()
                {
                    Periodo = periodo,
                    Abertos = movimentacao?.Abertos ?? 0,
                    Perdidos = movimentacao?.Perdidos ?? 0,
                    Recuperados = movimentacao?.Recuperados ?? 0,
                    Saldo = movimentacao?.Saldo ?? 0
                });
            }

            return resultaPeriodoCompleto;
        }

        /// <summary>
        /// True when the database has no sales at all. LoadDadosAsync then stops before touching
        /// Carregando, the table or the chart.
        /// </summary>
        private bool SemResultados()
        {
            return !_virtualDatabase.Vendas.Any();
        }

        /// <summary>
        /// Publishes the selected period only after its details have loaded. If loading throws, the
        /// error is only logged and nothing is published.
        /// </summary>
        async void PeriodoSelecionadoAlterado()
        {
            try
            {
                await CarregaListaDetalhes();
                PublicaPeriodoSelecionado();

            }
            catch (Exception ex)
            {
                Log.Error(ex, "Erro ao selecionar clientes");
            }
        }

        /// <summary>
        /// The version is taken before any await. Even a null selection bumps it, so pending
        /// queries for earlier selections are dropped. For example, selecting A gives version 1,
        /// then selecting B gives version 2 before A's fetch returns; A resumes, sees 1 not equal
        /// to 2, and leaves Detalhes to B.
        /// </summary>
        private async Task CarregaListaDetalhes()
        {
            var versao = ++_versaoDetalhes;
            if (PeriodoSelecionado == null)
            {
                Detalhes = [];
                return;
            }

            var periodo = PeriodoSelecionado.Value.Periodo;
            var historico = await AtividadeService.GetHistoricoElementoAsync(_virtualDatabase.PeriodoPermitido, _virtualDatabase.PeriodoSelecionado, new Cliente(_virtualDatabase), ConfiguracoesAtividade.GetFromPreferences(), Preferencias.GetPreferencias().DesconsiderarDevolucoes);
            // A newer call started while this one awaited the history, so this call's result is
            // stale and is discarded.
            if (versao != _versaoDetalhes)
                return;
            // The types are read after the await, so they reflect the checkboxes as they are when
            // the fetch completes, not when it started.
            var tiposAtividades = TiposAtividadesSelecionados().ToArray();

            // Both ends of the period are inclusive. The Join keeps only entries whose EntidadeID
            // matches a client in ClientesForaPeriodo. The result is a deferred query: each
            // enumeration of Detalhes reruns the filters and the join, using the period that was
            // selected when this call started.
            Detalhes = historico.Where(x => x.Data >= periodo.Inicial && x.Data <= periodo.Final)
                .Where(x => tiposAtividades.Contains(x.TipoAtividade))
                .Join(_virtualDatabase.ClientesForaPeriodo, item => item.EntidadeID, cliente => cliente.ID, (item, cliente) => new DetalheMovimentacao()
                {
                    Data = item.Data,
                    Cliente = cliente,
                    Atividade = item.TipoAtividade,
                    DescricaoTipo = MapeiaDescricaoTipoAtividade(item.TipoAtividade)
                });
        }

        /// <summary>
        /// Maps the checkboxes to activity types, with PerdidosVisiveis meaning
        /// eTipoAtividade.Inativo. SaldoVisivel is not consulted. With all three lines off, nothing
        /// is yielded, so every detail event is filtered out.
        /// </summary>
        private IEnumerable<eTipoAtividade> TiposAtividadesSelecionados()
        {
            if (NovosVisiveis)
            {
                yield return eTipoAtividade.Novo;
            }
            if (PerdidosVisiveis)
            {
                yield return eTipoAtividade.Inativo;
            }
            if (RecuperadosVisiveis)
            {
                yield return eTipoAtividade.Recuperado;
            }
        }

        public void CopiarConteudoParaAreaDeTransferencia()
        {
            dataGridHistorico.Copiar();
        }

        /// <summary>
        /// Exports Tabela, not the detail list. The grid converts the table rows into a DataTable
        /// for the Excel helper.
        /// </summary>
        public async Task SaveExcelFile(string caminho)
        {
            await ExcelHelpers.SaveExcelFileAsync(dataGridHistorico.ToDataTable(Tabela), caminho);
        }

        /// <summary>
        /// Runs during Loaded, before _iniciado is set. The TipoPeriodo setter fires
        /// OnTipoPeriodoChanged, but SeletorAlteradoAsync does nothing yet.
        /// </summary>
        private void CarregaPadroes()
        {
            var preferencias = Preferencias.GetPreferencias();

            TipoPeriodo = preferencias.Atividade_Movimentacao_Periodo;
        }

        /// <summary>
        /// Passes the sender and arguments through unchanged to FiltrosRapidosAlterados.
        /// </summary>
        private void Visualizacao_FiltrosSelecionadosAlterados(object sender, FiltrosSelecionadosRelatorioEventArgs e)
        {
            FiltrosRapidosAlterados(sender, e);
        }

        public void Dispose()
        {
        }

        /// <summary>
        /// Updates the object returned by Preferencias.GetPreferencias. Whether that change is
        /// stored beyond this object depends on Preferencias.
        /// </summary>
        private void SalvaPreferencias()
        {
            var preferencias = Preferencias.GetPreferencias();

            preferencias.Atividade_Movimentacao_Periodo = TipoPeriodo;
        }

        /// <summary>
        /// The period type is saved only after the reload completes. If LoadDadosAsync throws, the
        /// preference stays unchanged and the user sees an error message.
        /// </summary>
        private async Task SeletorAlteradoAsync(bool atualizaGrafico)
        {
            try
            {
                // Before the first load has finished, a selector change only updates the property
                // and reloads nothing.
                if (_iniciado)
                {
                    await LoadDadosAsync();
                    SalvaPreferencias();
                }
            }
            catch (Exception E)
            {
                MessageBox.Show("Desculpe, não foi possível abrir esse relatório.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
                Log.Error(E, "[Movimentação]: Erro");
            }
        }

        public async Task Atualiza()
        {
            await LoadDadosAsync();
        }

        public void Busca(string termo)
        {
        }

        /// <summary>
        /// A hover only counts while the series is visible, so hovering the checkbox of a hidden
        /// series leaves the flag false and nothing is highlighted.
        /// </summary>
        private void CheckBox_MouseEnter(object sender, MouseEventArgs e) =>
            NovosOver = NovosVisiveis;

        private void CheckBox_MouseLeave(object sender, MouseEventArgs e) =>
            NovosOver = false;

        private void Perdido_Enter(object sender, MouseEventArgs e) =>
            PerdidosOver = PerdidosVisiveis;

        private void Perdido_Leave(object sender, MouseEventArgs e) =>
            PerdidosOver = false;

        private void Recuperados_Enter(object sender, MouseEventArgs e) =>
            RecuperadosOver = RecuperadosVisiveis;

        private void Recuperados_Leave(object sender, MouseEventArgs e) =>
            RecuperadosOver = false;

        private void Saldo_Enter(object sender, MouseEventArgs e) =>
            SaldoOver = SaldoVisivel;

        private void Saldo_Leave(object sender, MouseEventArgs e) =>
            SaldoOver = false;

        private void PainelConfigurarAtividade_BotaoFecharClicado(object sender, EventArgs e)
        {
            PainelConfiguracoesVisivel = false;
        }
        /// <summary>
        /// A change to the activity parameters reloads the whole table and chart. This is async
        /// void, so the handler returns at the first await.
        /// </summary>
        private async void PainelConfigurarAtividade_ParametrosAtualizados(object sender, EventArgs e)
        {
            await Atualiza();
        }

        /// <summary>
        /// Each selected detail row becomes a client filter. Distinct uses Filtro's default
        /// equality comparer when the same client appears in several rows.
        /// </summary>
        private void DataGridCliente_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            var filtros = ((DataGrid)sender).SelectedItems.Cast<DetalheMovimentacao>().Select(item => new Filtro(eTipo.Cliente, item.Cliente.ID, item.Cliente.Nome)).Distinct().ToList();
            FiltrosRapidosAlterados(this, new FiltrosSelecionadosRelatorioEventArgs(filtros));
        }

        /// <summary>
        /// Without permission to share, ClipboardCopyMode.None stops the WPF grid from copying its
        /// rows to the clipboard.
        /// </summary>
        private void RemoverBotaoCopiarSeNaoHouverPermissaoAdicionalDoCompartilhamento()
        {
            if (!PermiteCompartilhar)
            {
                dataGridHistorico.ClipboardCopyMode = DataGridClipboardCopyMode.None;
            }
        }

        private void MontaCabecalhoDetalhe()
        {
            DetalheDataHeader = new ColunaTotal("Data", "");
            DetalheAtividadeHeader = new ColunaTotal("Status", "");
            DetalheClienteHeader = new ColunaTotal("Cliente", "");
        }

        /// <summary>
        /// The period header's total pairs the count with the element's name: a count of 1 uses
        /// NomeSingular, and any other count, 0 included, uses NomePlural, lower-cased in both
        /// cases.
        /// </summary>
        private void MontaCabecalho(int quantidadePeriodos)
        {
            var labelPeriodo = ElementoPeriodo.NomeSingular;
            PeriodoHeader = new ColunaTotal(labelPeriodo, $"{quantidadePeriodos} {(quantidadePeriodos == 1 ? ElementoPeriodo.NomeSingular : ElementoPeriodo.NomePlural).ToLower()}");
            AbertosHeader = new ColunaTotal("Abertos", "", eEstiloTotalColuna.Numerico);
            PerdidosHeader = new ColunaTotal("Perdidos", "", eEstiloTotalColuna.Numerico);
            RecuperadosHeader = new ColunaTotal("Recuperados", "", eEstiloTotalColuna.Numerico);
            SaldoHeader = new ColunaTotal("Saldo", "", eEstiloTotalColuna.Numerico);
        }

        // Publica o período para quem usa o componente consiga acessar como propriedade do DataContext.
        // Uso comum: criar um popup dentro do datatemplate.
        private void PublicaPeriodoSelecionado()
        {
            // When the selection is cleared, listeners receive null arguments instead of a period.
            if (!PeriodoSelecionado.HasValue)
            {
                DataSelecionada(this, null);
                return;
            }
           

            // The label is the period's ToString, which is the same text the X-axis labels use.
            DataSelecionada(this, new DataSelecionadaRelatorioEventArgs(PeriodoSelecionado.Value.Periodo.ToString(), PeriodoSelecionado.Value.Periodo));
        }

        /// <summary>
        /// The dictionary is rebuilt on every call, and a type other than the three keys throws
        /// KeyNotFoundException. Inativo is shown to the user as "Perdido".
        /// </summary>
        static string MapeiaDescricaoTipoAtividade(eTipoAtividade tipoAtividade)
        {
            return new Dictionary<eTipoAtividade, string>()
            {
                {eTipoAtividade.Novo, "Aberto"},
                {eTipoAtividade.Inativo, "Perdido"},
                {eTipoAtividade.Recuperado, "Recuperado"},
            }[tipoAtividade];

        }
    }
}
