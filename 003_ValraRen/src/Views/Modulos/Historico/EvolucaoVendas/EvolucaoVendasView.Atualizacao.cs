/*
 * Drives the sales-evolution module's loading and refresh. On load it takes the period and value
 * types from the module configuration or from user preferences, recomputes the evolution list on a
 * background task, and fills the chart, summary, table and partial-period warning from that one
 * list. Chart work is skipped when more than 300 periods are selected. Hovering a column
 * highlights the matching table row, and clicking a column opens a new tab that drills down to a
 * finer period type. Theme changes redraw the chart from the stored _evolucao list, so Atualiza
 * must have filled it first.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Controls;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase.Model;
using LiveChartsCore;
using LiveChartsCore.SkiaSharpView.Painting;
using System.Runtime.CompilerServices;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Model.Elemento;
using ValraRen.Views.Pagina;
using ValraRen.Views.Controls.PopupSelecao;
using LiveChartsCore.SkiaSharpView.WPF;
using Cyreren.Services.Model;
using ValraRen.Helpers;
using Cyreren.Helpers.Datas;
using Grid = System.Windows.Controls.Grid;
using Serilog;
using System.Windows.Media;
using ValraRen.Storages;

namespace ValraRen.Views.Modulos.Historico.EvolucaoVendas
{
    public partial class EvolucaoVendasView : UserControl, IModulo, IDisposable, INotifyPropertyChanged
    {
        /// <summary>
        /// Default period type until CarregaTipos replaces it from configuration or preferences.
        /// </summary>
        private eTipoSelecao _tipoPeriodo = eTipoSelecao.Mes;
        private eTipoSelecao _tipoValor = eTipoSelecao.Valor;

        private bool _dataGridVisivel = true;

        /// <summary>
        /// Proportional (star) size of the chart area, replaced by the saved preference in
        /// IniciaTamanhoGrafico.
        /// </summary>
        private System.Windows.GridLength _tamanhoGrafico = new System.Windows.GridLength(1,System.Windows.GridUnitType.Star);

        /// <summary>
        /// Backing list of table rows that the chart hover handlers search by period.
        /// </summary>
        private List<ItemTabela> _tabela = new List<ItemTabela>();

        private bool _graficoVisivel = true;
        private double _alturaGrafico = 800;

        #region Construtores

        /// <summary>
        /// Leaves _configuracoesModulo unset, so CarregaTipos falls back to the saved user
        /// preferences.
        /// </summary>
        public EvolucaoVendasView(Database database)
        {
            InitializeComponent();

            VirtualDatabase = database;

            _usuario = SessionSettings.Usuario;
            _token = SessionSettings.Token;

            // Progress<double> captures the synchronization context at construction, so reports
            // made from the background refresh raise ProgressChanged on the context that built the
            // view.
            _progresso = new Progress<double>();
            _progresso.ProgressChanged += _progresso_ProgressChanged;

            // The LiveCharts mapping is registered here, before any GraficoItem is drawn.
            IniciaTamanhoGrafico();
            ConfiguraGraficoMapper();
            CarregaRecomendacoes();
        }

        public EvolucaoVendasView(Database database, IConfiguracoesModulo configuracoesModulo)
        {
            InitializeComponent();

            VirtualDatabase = database;

            _configuracoesModulo = configuracoesModulo;

            _usuario = SessionSettings.Usuario;
            _token = SessionSettings.Token;

            _progresso = new Progress<double>();
            _progresso.ProgressChanged += _progresso_ProgressChanged;

            // Export is allowed when there is no logged-in user, since the null case defaults to
            // true.
            Permissoes(_usuario?.PermiteExportar ?? true);

            IniciaTamanhoGrafico();
            ConfiguraGraficoMapper();
            CarregaRecomendacoes();
        }

        #endregion

        /// <summary>
        /// Exceptions are caught here because this is async void. _moduloIniciado is set in
        /// finally, so the module counts as started even when loading failed.
        /// </summary>
        private async void UserControl_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            Log.Information("[Evolução de Vendas]: Iniciando...");
            try
            {
                CarregaTipos();
                await Atualiza();
                // The value type is counted as used only after a refresh that didn't throw.
                _tiposRecomendacao?.IniciaUsoTipo(TipoValor);

                EstaProcessando = false;
                DataGridVisivel = true;

                (System.Windows.Application.Current as App).TemaAlterado -= App_TemaAlterado;
                (System.Windows.Application.Current as App).TemaAlterado += App_TemaAlterado;
                Unloaded -= EvolucaoVendasView_Unloaded;
                Unloaded += EvolucaoVendasView_Unloaded;

                TelemetriaStorage.RegistrarEvento("Relatório de evolução de período por mês");

                Log.Information("[Evolução de Vendas]: Carregado com sucesso");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Evolução de Vendas]: Erro");
            }
            finally
            {
                Log.Information("[Evolução de Vendas]: Finalizado");
                _moduloIniciado = true;
            }
        }

        /// <summary>
        /// Redraws from the cached _evolucao list so CriarTema can apply the new theme's colors
        /// without recomputing the data.
        /// </summary>
        private async void App_TemaAlterado(object sender, eCorTema e)
        {
            await AtualizaGraficoAsync(_evolucao);
        }

        /// <summary>
        /// Detaches from the application-wide event, which would otherwise keep a reference to this
        /// view after it leaves the visual tree.
        /// </summary>
        private void EvolucaoVendasView_Unloaded(object sender, System.Windows.RoutedEventArgs e)
        {
            (System.Windows.Application.Current as App).TemaAlterado -= App_TemaAlterado;
        }

        void IniciaTamanhoGrafico()
        {
            // A saved proportion of 1.5 gives a 1.5* chart row; zero or negative values fall back
            // to 1*.
            double proporcao = Preferencias.GetPreferencias().Evolucao_RelatorioPeriodo_ProporcaoGrafico;
            TamanhoGrafico = proporcao > 0 ? new System.Windows.GridLength(proporcao, System.Windows.GridUnitType.Star) : new System.Windows.GridLength(1, System.Windows.GridUnitType.Star);
        }

        void Permissoes(bool permiteExportar)
        {
            // Without export permission, clipboard copying from the grid is turned off entirely
            // rather than just dropping the header.
            TipoCopiaDatagrid = permiteExportar ? DataGridClipboardCopyMode.IncludeHeader : DataGridClipboardCopyMode.None;
            PermiteCompartilhar = permiteExportar;
        }

        private void _progresso_ProgressChanged(object sender, double e)
        {
            Progresso = e;
        }

        void CarregaTipos()
        {
            // Configuration passed in, such as from a drill-down tab, takes precedence over
            // preferences; only the preference branch also sets TipoGrafico.
            if (_configuracoesModulo is ConfiguracoesEvolucaoVendas configs)
            {
                TipoPeriodo = configs.TipoPeriodo;
                TipoValor = configs.TipoValor;
            }
            else
            {
                IPreferencias preferencias = Preferencias.GetPreferencias();
                TipoPeriodo = preferencias.Evolucao_RelatorioPeriodo_TipoPesquisa;
                TipoValor = preferencias.Evolucao_RelatorioPeriodo_ValorPesquisa;
                TipoGrafico = preferencias.Evolucao_RelatorioPeriodo_TipoGrafico;
            }

        }

        void CarregaRecomendacoes()
        {
            List<TipoTempo> tiposRecomendados = Preferencias.GetPreferencias().Evolucao_RelatorioPeriodo_TiposMaisUsados;
            // The callback writes the manager's updated list back to preferences and saves it.
            _tiposRecomendacao = new TiposRecomendacoesManager(tiposRecomendados, (tipos) =>
            {
                var preferencias = Preferencias.GetPreferencias();
                preferencias.Evolucao_RelatorioPeriodo_TiposMaisUsados = tipos;
                preferencias.Salvar();
            }, Log.Logger);
            // Only the eight top recommendations are shown as suggestions.
            Sugestoes = _tiposRecomendacao.GetRecomendados(8);
        }

        public async Task Atualiza()
        {
            // The list is cleared before the background work starts, so a theme redraw during the
            // refresh uses an empty list instead of stale data.
            _evolucao = [];


            await Task.Run(async () =>
            {
                IList<PeriodoCalendario> periodos = PeriodoHelpers.GetPeriodosPermitidos(TipoPeriodo, VirtualDatabase.DataFinalSelecionada, VirtualDatabase.PeriodoPermitido);
                IElemento elemento = ElementoFactory.GetElemento(TipoValor, VirtualDatabase);
                // Month, bimester, trimester and semester pass true to GetEvolucaoComAno; day,
                // week and year pass false.
                var tiposPermitidos = new[] { eTipoSelecao.Mes, eTipoSelecao.Bimestre, eTipoSelecao.Trimestre, eTipoSelecao.Semestre };
                _evolucao = EvolucaoServices.GetEvolucaoComAno(VirtualDatabase, periodos, elemento, tiposPermitidos.Contains(TipoPeriodo)).ToList();

                await AtualizaGraficoAsync(_evolucao);
                PreencheResumo(_evolucao);
                PreencheTabela(_evolucao);
                // If the service returns no items, First throws, and the exception surfaces from
                // Atualiza to its caller.
                AvisoDePeriodoParcial(periodos, _evolucao.First().Periodo.ToString());
            });
        }

        void AvisoDePeriodoParcial(IList<PeriodoCalendario> todosOsPeriodos, string nomePrimeiroPeriodo)
        {
            // Example: the allowed range starts Jan 1 and the selection starts Mar 15 with monthly
            // periods. No period begins on Mar 15, so the warning is raised and shows the first
            // period's name. When both starts match, there is no warning.
            AvisoPeriodoParcial = VirtualDatabase.PeriodoPermitido.Inicial != VirtualDatabase.DataInicialSelecionada && !todosOsPeriodos.Any(periodo => periodo.Inicial == VirtualDatabase.DataInicialSelecionada);
            if (AvisoPeriodoParcial)
            {
                NomePeriodoParcial = nomePrimeiroPeriodo;
            }
        }

        void ConfiguraGraficoMapper()
        {
            LiveChartsCore.LiveCharts.Configure(config =>
            {
                // The mapping is global: X is the item's position in the series, and Y comes from
                // GetValorGrafico.
                config.HasMap<GraficoItem>((valor, index) => new LiveChartsCore.Kernel.Coordinate(index, GetValorGrafico(valor)));
            });
        }

        async Task AtualizaGraficoAsync(List<EvolucaoItemComAno> evolucao)
        {
            IList<PeriodoCalendario> periodosSelecionados = PeriodoHelpers.GetPeriodosSelecionados(TipoPeriodo, VirtualDatabase);
            // Over 300 periods the chart is disabled and GraficoCarregado is left unchanged.
            if (periodosSelecionados.Count > 300)
            {
                GraficoPermitido = false;
                return;
            }
            GraficoPermitido = true;


            // The theme is built before the values are loaded, so the series are created with the
            // current colors.
            CriarTema(evolucao, periodosSelecionados);


            await CarregaValoresEPeriodos(evolucao, periodosSelecionados);

            GraficoCarregado = true;
        }





        private void ColumnSeries_ChartPointPointerHoverLost(LiveChartsCore.Kernel.Sketches.IChartView chart, LiveChartsCore.Kernel.ChartPoint<GraficoItem, LiveChartsCore.SkiaSharpView.Drawing.Geometries.RoundedRectangleGeometry, LiveChartsCore.SkiaSharpView.Drawing.Geometries.LabelGeometry> point)
        {
            // Hover events can arrive before PreencheTabela has filled the table, so an empty
            // table is ignored.
            if (Tabela == null || Tabela.Count == 0)
            {
                return;
            }

            Periodo periodo = point.Model.PeriodoAtual.Periodo;

            ItemTabela itemTab = Tabela.FirstOrDefault(x => x.Periodo == periodo);
            if (itemTab != null)
            {
                itemTab.IsMouseOver = false;
            }
        }

        private void ColumnSeries_DataPointerHover(LiveChartsCore.Kernel.Sketches.IChartView chart, LiveChartsCore.Kernel.ChartPoint<GraficoItem, LiveChartsCore.SkiaSharpView.Drawing.Geometries.RoundedRectangleGeometry, LiveChartsCore.SkiaSharpView.Drawing.Geometries.LabelGeometry> point)
        {
            if (Tabela == null || Tabela.Count == 0)
            {
                return;
            }

            // All rows are cleared first so only the hovered period stays highlighted.
            foreach (var item in Tabela)
            {
                item.IsMouseOver = false;
            }

            Periodo periodo = point.Model.PeriodoAtual.Periodo;
            ItemTabela itemTab = Tabela.FirstOrDefault(x => x.Periodo == periodo);
            if (itemTab != null)
            {
                itemTab.IsMouseOver = true;
            }
        }

        private void ColumnSeries_PointMeasured(LiveChartsCore.Kernel.ChartPoint<GraficoItem, LiveChartsCore.SkiaSharpView.Drawing.Geometries.RoundedRectangleGeometry, LiveChartsCore.SkiaSharpView.Drawing.Geometries.LabelGeometry> obj)
        {
            if (obj.Visual == null)
            {
                return;
            }

            // In colored mode the per-point gradient is removed. Otherwise each column gets a
            // diagonal gradient: red tones for negative values, green tones for zero or positive,
            // the first color at alpha 200 and the second at 100.
            if (TipoGrafico == eTipoGrafico.Colorido)
            {
                obj.Visual.Fill = null;
            }
            else
            {
                SkiaSharp.SKColor[] cores = obj.Coordinate.PrimaryValue < 0 ? [new SkiaSharp.SKColor(0xed, 0x3e, 0x3e, 200), new SkiaSharp.SKColor(0xed, 106, 62, 100)] : [new SkiaSharp.SKColor(0x16, 0x9c, 66, 200), new SkiaSharp.SKColor(0x2c, 0xbd,0xf, 100)];
                LiveChartsCore.SkiaSharpView.Painting.LinearGradientPaint paint = new LiveChartsCore.SkiaSharpView.Painting.LinearGradientPaint(cores[0],cores[1],new SkiaSharp.SKPoint(0, 0),new SkiaSharp.SKPoint(1,1));

                obj.Visual.Fill = paint;
            }
        }

        private void ColumnSeries_DataPointerDown(LiveChartsCore.Kernel.Sketches.IChartView chart, IEnumerable<LiveChartsCore.Kernel.ChartPoint<GraficoItem, LiveChartsCore.SkiaSharpView.Drawing.Geometries.RoundedRectangleGeometry, LiveChartsCore.SkiaSharpView.Drawing.Geometries.LabelGeometry>> points)
        {
            // Day is the finest period type, so clicking a daily column has nowhere to drill down
            // to.
            if (TipoPeriodo == eTipoSelecao.Dia)
            {
                return;
            }

            Periodo selecionado = points.First().Model.PeriodoAtual.Periodo;

            // Maps each type to the next finer one; for example Trimestre opens by month and
            // Semana opens by day. Any unmapped type throws.
            eTipoSelecao GetPeriodoDetalhamento(eTipoSelecao tipoPeriodo)
            {
                return tipoPeriodo switch
                {
                    eTipoSelecao.Semana => eTipoSelecao.Dia,
                    eTipoSelecao.Mes => eTipoSelecao.Dia,
                    eTipoSelecao.Bimestre => eTipoSelecao.Mes,
                    eTipoSelecao.Trimestre => eTipoSelecao.Mes,
                    eTipoSelecao.Semestre => eTipoSelecao.Mes,
                    eTipoSelecao.Ano => eTipoSelecao.Mes,
                    _ => throw new Exception()
                };
            }

            var config = new ConfiguracoesEvolucaoVendas(GetPeriodoDetalhamento(TipoPeriodo), TipoValor);

            // The new tab gets the clicked period and a copy of the current filters, so later
            // filter changes here don't alter it.
            var paginaView = new PaginaView(eModulo.EvolucaoDeVendas, config, VirtualDatabase.Filtros.ToList(), selecionado);
            AdicionarAba(this, new AdicionarAbaEventArgs(paginaView));
        }







    }
}
