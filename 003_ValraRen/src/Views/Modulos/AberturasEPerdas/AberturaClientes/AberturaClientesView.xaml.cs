/*
 * Loads and shows the history of customer openings, grouped by a chosen kind of element and split
 * into chosen periods, as a chart and a report with two indicators. On Loaded, CarregaPadroes
 * picks the element and period types from the module configuration or the saved preferences.
 * LoadDadosAsync then computes the openings and periods on a worker thread, updates the total and
 * the average, and publishes new ParametrosGrafico and ParametrosRelatorio objects for the child
 * chart and report. Selector changes reload through SeletorAlteradoAsync only once the first load
 * has finished, and then save the choices as preferences. The radio buttons only switch which of
 * the chart and the report is visible.
 */
#nullable enable

using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes.Controles.Grafico;
using ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes.Controles.Relatorio;
using ValraRen.Views.Modulos.Desempenho.Ranking;
using ValraRen.Views.Modulos.Historico.EvolucaoVendas;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using Serilog;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes
{
    [SuppressMessage("Performance", "CA1822:Marcar membros como estáticos")]
    public partial class AberturaClientesView : UserControl, IModulo, IDisposable, INotifyPropertyChanged
    {
        /// <summary>
        /// Set in the Loaded handler's finally block, so it becomes true even if the first load
        /// failed; until then SeletorAlteradoAsync does nothing.
        /// </summary>
        private bool _iniciado = false;
        /// <summary>
        /// Stays null when the two-argument constructor is used or when the given configuration is
        /// not a ConfiguracoesAberturaClientes, because of the `as` cast; CarregaPadroes then falls
        /// back to the saved preferences.
        /// </summary>
        private readonly ConfiguracoesAberturaClientes _configuracoes = null;

        public ValraRen.VirtualDatabase.DataModel.Database? VirtualDatabase { get; private set; }

        public bool Carregando { get; set; }

        public ParametrosGrafico? ParametrosGrafico { get; private set; }

        public ParametrosRelatorio? ParametrosRelatorio { get; private set; }

        public eTipoSelecao TipoSelecao { get; set; }

        /// <summary>
        /// Passes false, so a change of element type rebuilds the indicators and the report but
        /// keeps the current ParametrosGrafico.
        /// </summary>
        public async void OnTipoSelecaoChanged()
        {
            await SeletorAlteradoAsync(false);
        }

        public eTipoSelecao TipoPeriodo { get; set; }

        /// <summary>
        /// Passes true because the periods change, so the chart parameters are rebuilt as well.
        /// </summary>
        public async void OnTipoPeriodoChanged()
        {
            await SeletorAlteradoAsync(true);
        }

        /// <summary>
        /// Built anew by the factory on every read and may be null; the members that use it with
        /// `!` assume it is not.
        /// </summary>
        public IElementoFiltro? ElementoSelecao
            => ElementoFactory.GetElementoFiltro(TipoSelecao, VirtualDatabase);

        public IElemento? ElementoPeriodo
            => ElementoFactory.GetElemento(TipoPeriodo, VirtualDatabase);

        public bool GraficoVisivel { get; private set; }

        public bool RelatorioVisivel { get; private set; }

        public bool SeparadorVisivel
            => GraficoVisivel && RelatorioVisivel;

        public int TotalClientesAbertos { get; private set; }

        public double ClientesAbertosPorPeriodo { get; private set; }

        /// <summary>
        /// Needs a non-null ElementoPeriodo and lowercases its singular name after "Média por".
        /// </summary>
        public string TituloMediaAberturas => $"Média por {ElementoPeriodo!.NomeSingular.ToLower()}";

        public bool PermiteCompartilhar { get; private set; }

        public Func<string, Task> CreateExcelFile => SaveExcelFile;

        /// <summary>
        /// Copies from the report's data grid, whatever the current display mode.
        /// </summary>
        public Action CopiarConteudo => () => Relatorio.dataGridHistorico.Copiar();

        public string? NomeModuloCompartilhamento
            => "Relatório de abertura de clientes por " + ElementoSelecao!.NomeSingular.ToLower();

        public eModulo TipoModulo => eModulo.AberturaClientesView;

        public string Nome => "Histórico de Aberturas";

        public ImageSource Icone => (ImageSource)FindResource("IconeMenuHistoricoAberturas");

        public bool PermiteFiltros => true;

        public bool TelaCheia { get; set; }

        public bool TelaGrande { get; set; }

        /// <summary>
        /// Element types the selector should hide: single orders, order items and single customers,
        /// with or without grouped branches.
        /// </summary>
        private List<eTipoSelecao> _naoExibirTiposElemento = new() 
        { 
            eTipoSelecao.Pedido, eTipoSelecao.ItemDePedido, eTipoSelecao.Cliente, eTipoSelecao.ClienteFiliaisAgrupadas 
        };
        
        public List<eTipoSelecao> NaoExibirTiposElemento
        {
            get => _naoExibirTiposElemento;
            private set => _naoExibirTiposElemento = value;
        }

        /// <summary>
        /// Day is the only period type hidden.
        /// </summary>
        private List<eTipoSelecao> _naoExibirTiposPeriodo = new() 
        { 
            eTipoSelecao.Dia
        };

        public List<eTipoSelecao> NaoExibirTiposPeriodo
        {
            get => _naoExibirTiposPeriodo;
            private set => _naoExibirTiposPeriodo = value;
        }

        public bool EstaProcessando { get; set; }

        public bool PermiteData => true;

        public bool PermiteBusca => true;

        /// <summary>
        /// Also true when there is no database, unlike SemResultados, which dereferences it.
        /// </summary>
        public bool PossuiResultado => VirtualDatabase == null || VirtualDatabase.Vendas.Any();

        public bool PainelVisivel { get; set; }

        private double _larguraMinimaTelaGrande = 800;
        public double LarguraMinimaTelaGrande
        {
            get => _larguraMinimaTelaGrande;
            set
            {
                _larguraMinimaTelaGrande = value;
            }
        }

        public bool BuscaVisivel { get; set; }

        public event EventHandler<NavegarModuloEventArgs>? NavegarParaModulo;

        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosRapidosAlterados;

        public event EventHandler<DataSelecionadaRelatorioEventArgs>? DataSelecionada;

        public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;

        public event PropertyChangedEventHandler? PropertyChanged;

        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosSelecionadosAlterados;

        public event EventHandler? DadosAtualizados;

        public AberturaClientesView(ValraRen.VirtualDatabase.DataModel.Database virtualDatabase, bool permiteExportar)
        {
            InitializeComponent();

            VirtualDatabase = virtualDatabase;

            this.PermiteCompartilhar = permiteExportar;
        }

        /// <summary>
        /// Chains to the first constructor, so InitializeComponent and the database assignment run
        /// before the configuration is stored.
        /// </summary>
        public AberturaClientesView(
            VirtualDatabase.DataModel.Database virtualDatabase, 
            bool permiteExportar, 
            IConfiguracoesModulo configuracoes) : this(virtualDatabase, permiteExportar)
        {
            _configuracoes = configuracoes as ConfiguracoesAberturaClientes;
        }

        /// <summary>
        /// Errors are logged, recorded and shown here and never rethrown, since an async void
        /// handler has no caller to catch them.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                Log.Information($"[Abertura de clientes]: Iniciando...");

                CarregaPadroes();

                await LoadDadosAsync(true);

                Log.Information($"[Abertura de clientes]: Carregado com sucesso");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Abertura de clientes]: Erro");
                TelemetriaStorage.RegistrarErro($"Erro ao carregar módulo {Nome}");
                MessageBox.Show("Desculpe, houve um erro ao carregar este módulo", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
            finally
            {
                _iniciado = true;
                Log.Information($"[Abertura de clientes]: Concluído");
                TelemetriaStorage.RegistrarEvento($"Histórico de ativação");
            }
        }

        /// <summary>
        /// Clears the search before every load, so a search typed against the previous data never
        /// stays applied to new results.
        /// </summary>
        public async Task LoadDadosAsync(bool atualizaGrafico)
        {
            try
            {
                void OnDadosAtualizados(object? se, EventArgs ev)
                {
                    BuscaControl.Limpar();
                }

                BuscaControl.Limpar();
                FiltrosSelecionadosAlterados += Visualizacao_FiltrosSelecionadosAlterados;
                DadosAtualizados += OnDadosAtualizados;
                this.BuscaVisivel = false;
                Pesquisar.IsChecked = false;

                // With no sales the method returns before computing anything, so the previous
                // chart and report parameters stay as they were; the finally block still clears
                // Carregando.
                if (SemResultados())
                    return;

                Carregando = true;
                var aberturas = new List<EntidadePeriodoAberturas>();
                Periodo[] todosOsPeriodos = Array.Empty<Periodo>();

                // The heavy work runs off the UI thread and hands back its results through the
                // captured locals; if the factory returns no element, both stay empty.
                await Task.Run(() =>
                {
                    var elemento = ElementoFactory.GetElementoFiltro(this.TipoSelecao, this.VirtualDatabase);
                    if (elemento is null)
                        return;
                    aberturas = AberturaClientesServices.GetHistoricoDeAberturasPorElemento(elemento, this.VirtualDatabase, this.TipoPeriodo).ToList();
                    var periodos = PeriodoHelpers.GetPeriodosSelecionados(this.TipoPeriodo, this.VirtualDatabase).ToArray();
                    todosOsPeriodos = periodos;
                });
                // Runs back on the calling context after the await, so the bound indicator
                // properties are set from there.
                AtualizarIndicadores(aberturas, todosOsPeriodos);
                // When false, ParametrosGrafico keeps the object from an earlier load, which may
                // describe the previous element type.
                if (atualizaGrafico)
                {
                    this.ParametrosGrafico = new ParametrosGrafico()
                    {
                        Aberturas = aberturas,
                        TodosOsPeriodos = todosOsPeriodos,
                        TipoPeriodo = this.TipoPeriodo,
                        VirtualDatabase = this.VirtualDatabase
                    };
                }
                // A new object is assigned on every load, even with the same lists, so whatever
                // watches this property gets a new value each time.
                this.ParametrosRelatorio = new ParametrosRelatorio()
                {
                    Aberturas = aberturas,
                    TodosOsPeriodos = todosOsPeriodos,
                    PermiteCompartihar = this.PermiteCompartilhar,
                    ElementoSelecao = this.ElementoSelecao,
                    VirtualDatabase = this.VirtualDatabase
                };

                // Raised after each completed load with a null filter payload.
                FiltrosRapidosAlterados?.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(null!));

                Log.Information($"[Carregando clientes abertos]: Concluído com sucesso");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Carregando clientes abertos]: Erro");
                // Rethrows so each caller shows its own message; Carregando is still reset by the
                // finally block.
                throw;
            }
            finally
            {
                Carregando = false;
            }
        }

        /// <summary>
        /// Unlike Atualiza, this entry point catches the load error and shows a message instead of
        /// passing it on.
        /// </summary>
        public async Task AtualizaAsync()
        {
            try
            {
                await LoadDadosAsync(true);
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Abertura de clientes]: Erro");
                MessageBox.Show($"Houve um problema ao carregar a relação de clientes abertos.\n\nSe o problema persistir, experimente reinstalar o Cyreren BI.",
                    "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Assumes VirtualDatabase is set; true when the database holds no sales at all.
        /// </summary>
        private bool SemResultados()
            => !this.VirtualDatabase!.Vendas.Any();

        /// <summary>
        /// Exports the DataTable that the report builds from its current contents.
        /// </summary>
        public async Task SaveExcelFile(string caminho)
        {
           await ExcelHelpers.SaveExcelFileAsync(this.Relatorio.GetDataTable(), caminho);
        }

        /// <summary>
        /// A module configuration, when present, overrides the user's saved preferences for both
        /// selectors.
        /// </summary>
        private void CarregaPadroes()
        {
            if (this._configuracoes is not null)
            {
                this.TipoSelecao = this._configuracoes.Elemento;
                this.TipoPeriodo = this._configuracoes.Periodo;
            }
            else
            {
                var preferencias = Preferencias.GetPreferencias();
                this.TipoSelecao = preferencias.Atividade_AberturaClientes_Elemento;
                this.TipoPeriodo = preferencias.Atividade_AberturaClientes_Periodo;
            }
        }

        private void Busca_BuscaAtualizada(object sender, EventArgs e) 
            => this.Relatorio.Busca(this.BuscaControl.Valor);

        /// <summary>
        /// Forwards the event with the original sender, not this control.
        /// </summary>
        private void Visualizacao_FiltrosSelecionadosAlterados(object sender, FiltrosSelecionadosRelatorioEventArgs e) 
            => FiltrosRapidosAlterados!.Invoke(sender, e);

        public void Dispose()
        {

        }

        /// <summary>
        /// Only assigns the values on the preferences object returned by GetPreferencias.
        /// </summary>
        private void SalvaPreferencias()
        {
            IPreferencias preferencias = Preferencias.GetPreferencias();
            preferencias.Atividade_AberturaClientes_Elemento = this.TipoSelecao;
            preferencias.Atividade_AberturaClientes_Periodo = this.TipoPeriodo;
        }

        /// <summary>
        /// SalvaPreferencias runs only after a successful load, so a selection that failed to load
        /// is not stored.
        /// </summary>
        private async Task SeletorAlteradoAsync(bool atualizaGrafico)
        {
            try
            {
                if (_iniciado)
                {
                    await LoadDadosAsync(atualizaGrafico);
                    SalvaPreferencias();
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Desculpe, não foi possível abrir esse relatório.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
                Log.Error(ex, "[Abertura de clientes]: Erro");
            }
        }

        /// <summary>
        /// Same reload as AtualizaAsync, but any error propagates to the caller.
        /// </summary>
        public async Task Atualiza()
        {
            await LoadDadosAsync(true);
        }

        private void BuscaControl_BuscaFechada(object sender, EventArgs e)
        {
            this.BuscaVisivel = false;
        }

        /// <summary>
        /// The null-conditional check covers the named control not being assigned yet when Checked
        /// fires.
        /// </summary>
        private void ExibirGraficoRelatorio_Checked(object sender, RoutedEventArgs e)
        {
            if (ExibirGraficoRelatorio?.IsChecked == true)
            {
                AtualizarExibicao(eTipoExibicao.GraficoERelatorio);
            }
        }

        private void ExibirGrafico_Checked(object sender, RoutedEventArgs e)
        {
            if (ExibirGrafico?.IsChecked == true)
            {
                AtualizarExibicao(eTipoExibicao.Grafico);
            }
        }

        private void ExibirRelatorio_Checked(object sender, RoutedEventArgs e)
        {
            if (ExibirRelatorio?.IsChecked == true)
            {
                AtualizarExibicao(eTipoExibicao.Relatorio);
            }
        }

        /// <summary>
        /// GraficoERelatorio sets both flags, Grafico only the chart and Relatorio only the report;
        /// SeparadorVisivel is therefore true only for GraficoERelatorio.
        /// </summary>
        private void AtualizarExibicao(eTipoExibicao tipoExibicao)
        {
            GraficoVisivel = tipoExibicao is eTipoExibicao.Grafico or eTipoExibicao.GraficoERelatorio ? true : false;
            RelatorioVisivel = tipoExibicao is eTipoExibicao.GraficoERelatorio or eTipoExibicao.Relatorio ? true : false;
        }

        private void GraficoControl_AdicionarAba(object sender, AdicionarAbaEventArgs e)
        {
            AdicionarAba?.Invoke(sender, e);
        }

        /// <summary>
        /// The average is the total divided by the number of periods; for example, 30 openings over
        /// 6 periods gives 5.0.
        /// </summary>
        private void AtualizarIndicadores(List<EntidadePeriodoAberturas> aberturas, Periodo[] periodos)
        {
            TotalClientesAbertos = aberturas.Sum(x => x.Aberturas);
            // The conversion avoids integer division: 7 openings over 2 periods gives 3.5, not 3.
            // With no periods the double division does not throw and gives NaN for a total of 0 or
            // positive infinity otherwise.
            ClientesAbertosPorPeriodo = Convert.ToDouble(TotalClientesAbertos) / periodos.Length;
        }
    }
}
