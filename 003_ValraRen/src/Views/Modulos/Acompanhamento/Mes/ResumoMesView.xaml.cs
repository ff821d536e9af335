/*
 * A WPF user control that shows one month's sales summary. It binds to a ResumoMesVM built over
 * the shared Database, and its code-behind turns clicks on indicators, rankings, customer, city,
 * state and representative lists and large orders into new PaginaView tabs, which it raises
 * through AdicionarAba. Most handlers build a filter list by copying the database's current
 * Filtros, drop the filters of the clicked kind and add the clicked items in their place. They
 * then pass either the selected month or a period running from the allowed start to the month's
 * end. Loading starts in the Loaded handler through Atualiza, and the map is loaded later, once it
 * has scrolled into view.
 */
using PopupSelecao = ValraRen.Views.Controls.PopupSelecao;
using Controls.Indicadores;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using Cliente = ValraRen.VirtualDatabase.DataModel.Cliente;
using Representante = ValraRen.VirtualDatabase.DataModel.Representante;
using ValraRen.Storages;
using ValraRen.Views.Controls.BlocoValor;
using ValraRen.Views.Controls.CalendarioMes;
using ValraRen.Views.Modulos.Acompanhamento.Controls.MaioresPedidos;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas;
using ValraRen.Views.Modulos.Clientes.Atividade;
using ValraRen.Views.Modulos.Desempenho.Ranking;
using ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs;
using ValraRen.Views.Modulos.Vendas.Pedidos;
using ValraRen.Views.Pagina;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using Cyreren.Services.Model;
using Serilog;
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls;
using ValraRen.Views.Controls.CalendarMenu3;

namespace ValraRen.Views.Modulos.Acompanhamento.Mes
{
    public partial class ResumoMesView : UserControl, IModulo, IDisposable, INotifyPropertyChanged
    {
        /// <summary>
        /// Serves as the DataContext and holds every value shown on screen. Handlers read Mes and
        /// the lists of new, recovered and inactive items from it, and the month panel writes Mes
        /// back into it.
        /// </summary>
        private readonly ResumoMesVM _vm;
        /// <summary>
        /// Supplies the current Filtros and PeriodoPermitido, which are reused for every tab this
        /// control opens.
        /// </summary>
        private readonly Database _virtualDatabase;

        #region IModulo

        /// <summary>
        /// Module metadata read by the host. Icone calls FindResource on every read, so it throws
        /// if the IconeMenuMes resource can't be reached from this control.
        /// </summary>
        public Model.eModulo TipoModulo => Model.eModulo.ResumoVendasMes;
        public string Nome => "Resumo do Mês";
        public ImageSource Icone => (ImageSource) FindResource("IconeMenuMes");
        public bool PermiteFiltros => true;
        public bool PermiteData => false;
        public bool PossuiResultado => true;

        #endregion

        private bool _telaCheia;
        private bool _estaProcessando;
        private bool _telaGrande;
        /// <summary>
        /// The threshold starts at 1000 and is exposed with change notification through
        /// LarguraMinimaTelaGrande.
        /// </summary>
        private double _larguraMinimaTelaGrande = 1000;

        public event EventHandler<NavegarModuloEventArgs>? NavegarParaModulo;
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosRapidosAlterados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs>? DataSelecionada;
        /// <summary>
        /// Each drill-down in this control reaches the host through this event. It is raised
        /// directly by the click handlers and also relayed from the view model's own AdicionarAba.
        /// </summary>
        public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;
        public event PropertyChangedEventHandler? PropertyChanged;

        public bool TelaCheia
        {
            get => _telaCheia;
            set
            {
                // Returning early on an equal value means PropertyChanged fires only on a real
                // change. The other setters follow the same pattern.
                if (_telaCheia == value)
                {
                    return;
                }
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
                {
                    return;
                }
                _estaProcessando = value;
                OnPropertyChanged(nameof(EstaProcessando));
            }
        }

        public bool TelaGrande
        {
            get => _telaGrande;
            set
            {
                if (_telaGrande == value)
                {
                    return;
                }
                // The view model is updated before the notification is raised, so anything
                // reacting to PropertyChanged already sees _vm.TelaGrande holding the new value.
                _telaGrande = value;
                OnTelaGrandeChanged();
                OnPropertyChanged(nameof(TelaGrande));
            }
        }

        public double LarguraMinimaTelaGrande
        {
            get => _larguraMinimaTelaGrande;
            set
            {
                if (_larguraMinimaTelaGrande == value)
                {
                    return;
                }
                _larguraMinimaTelaGrande = value;
                OnPropertyChanged(nameof(LarguraMinimaTelaGrande));
            }
        }

        /// <summary>
        /// Copies the flag into the view model. It does nothing while _vm is still null.
        /// </summary>
        public void OnTelaGrandeChanged()
        {
            if (_vm == null)
            {
                return;
            }
            _vm.TelaGrande = TelaGrande;
        }

        public ResumoMesView(Database virtualDatabase)
        {
            // The view model is created first and takes the current TelaGrande, which is still its
            // default false at this point. Setting DataContext before InitializeComponent lets the
            // XAML bindings resolve against the view model as soon as the elements are built.
            _vm = new ResumoMesVM(virtualDatabase) { TelaGrande = TelaGrande };
            DataContext = _vm;
            _virtualDatabase = virtualDatabase;
            // Relays the view model's tab requests and keeps the original sender, so the host
            // handles them like the ones raised here.
            _vm.AdicionarAba += (object sender, AdicionarAbaEventArgs e) =>
            {
                AdicionarAba?.Invoke(sender, e);
            };
            // Named elements such as BotaoCalendario, ScrollControl and MapaControl exist only
            // after this call, so the handlers below depend on it having run.
            InitializeComponent();
        }

        /// <summary>
        /// An async void handler has to catch its own exceptions. Atualiza already catches LoadData
        /// failures, so the telemetry event and the success log are also written after a failed
        /// load, and this catch sees only exceptions thrown outside LoadData.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            Log.Information("[Resumo do Mês]: Iniciando");
            try
            {
                await Atualiza();
                TelemetriaStorage.RegistrarEvento("Resumo de Vendas - Mês");
                Log.Information("[Resumo do Mês]: Carregado com sucesso");
            }
            catch(Exception ex)
            {
                Log.Error(ex, "[Resumo do Mês]: Erro");
                MessageBox.Show("Houve um problema ao carregar o Resumo do Mês.\n\nSe o problema persistir, tente reinstalar o Cyreren.", "Erro");
            }
            finally
            {
                Log.Information("[Resumo do Mês]: Finalizado");
            }
        }
        #region Métodos públicos

        /// <summary>
        /// Public so the host can reload the module. Any exception from LoadData is logged and
        /// recorded as a telemetry error under the module name and is not rethrown, so callers
        /// can't tell a failed load from a successful one.
        /// </summary>
        public async Task Atualiza()
        {
            Log.Information("[Carrega módulo]: Iniciando");
            try
            {
                await _vm.LoadData();
                Log.Information("[Carrega módulo]: Carregado com sucesso");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "Erro ao carregar módulo {Titulo}", Nome);
                TelemetriaStorage.RegistrarErro("Erro ao carregar módulo " + Nome);
            }
        }

        #endregion

        #region Eventos de indicadores

        /// <summary>
        /// Opens the portfolio-composition report for the new customers. It returns when no month
        /// is selected. It builds one Cliente filter per customer and keeps every current filter
        /// except the customer ones, so the report covers exactly these customers within the other
        /// active dimensions. The period runs from the start of PeriodoPermitido to the selected
        /// month's Final.
        /// </summary>
        private void BotaoClientesNovos_Click(object sender, RoutedEventArgs e)
        {
            if (_vm.Mes == null)
            {
                return;
            }
            // ToList materializes the filters so AddRange can append the other kinds of filter to
            // them.
            var ids = _vm.ClientesNovos.Select(c => new Filtro(eTipo.Cliente, c.ID, c.Nome)).ToList();
            ids.AddRange(_virtualDatabase.Filtros.Where(filtro => filtro.Tipo != eTipo.Cliente));
            var configRelatorio = new ConfiguracoesRelatorioComposicaoCarteira(eTipoRelatorio.Cliente);
            var paginaRelatorio = new PaginaView(Model.eModulo.RelatorioAtividadeComposicaoCarteira, configRelatorio, ids, new Periodo(_virtualDatabase.PeriodoPermitido.Inicial, _vm.Mes.Final));
            AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaRelatorio));
        }

        /// <summary>
        /// Same flow as the new-customer button, but over ClientesRecuperados.
        /// </summary>
        private void BotaoClientesRecuperados_Click(object sender, RoutedEventArgs e)
        {
            if (_vm.Mes == null)
            {
                return;
            }
            var ids = _vm.ClientesRecuperados.Select(c => new Filtro(eTipo.Cliente, c.ID, c.Nome)).ToList();
            ids.AddRange(_virtualDatabase.Filtros.Where(filtro => filtro.Tipo != eTipo.Cliente));
            var configRelatorio = new ConfiguracoesRelatorioComposicaoCarteira(eTipoRelatorio.Cliente);
            var paginaRelatorio = new PaginaView(Model.eModulo.RelatorioAtividadeComposicaoCarteira, configRelatorio, ids, new Periodo(_virtualDatabase.PeriodoPermitido.Inicial, _vm.Mes.Final));
            AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaRelatorio));
        }

        /// <summary>
        /// Same flow again, but over ClientesInativos.
        /// </summary>
        private void BotaoClientesInativos_Click(object sender, RoutedEventArgs e)
        {
            if (_vm.Mes == null)
            {
                return;
            }
            var ids = _vm.ClientesInativos.Select(c => new Filtro(eTipo.Cliente, c.ID, c.Nome)).ToList();
            ids.AddRange(_virtualDatabase.Filtros.Where(filtro => filtro.Tipo != eTipo.Cliente));
            var configRelatorio = new ConfiguracoesRelatorioComposicaoCarteira(eTipoRelatorio.Cliente);
            var paginaRelatorio = new PaginaView(Model.eModulo.RelatorioAtividadeComposicaoCarteira, configRelatorio, ids, new Periodo(_virtualDatabase.PeriodoPermitido.Inicial, _vm.Mes.Final));
            AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaRelatorio));
        }

        /// <summary>
        /// Opens the sales report grouped by order. It keeps the filters unchanged and uses the
        /// selected month as the period.
        /// </summary>
        private void BotaoTodosOsPedidosDoDia_Click(object sender, RoutedEventArgs e)
        {
            var configuracoesRelatorio = new ConfiguracoesRelatorioVendas(PopupSelecao.eTipoSelecao.Pedido);
            var paginaView = new PaginaView(Model.eModulo.RelatorioVendas, configuracoesRelatorio, _virtualDatabase.Filtros.ToList(), _vm.Mes);
            AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Chooses the target from the element's PermiteFiltroDados flag. When the flag is true it
        /// opens the sales report; otherwise it opens the sales dashboard. Both pass the current
        /// filters and the month. The return stops both tabs from opening.
        /// </summary>
        private void AbreModuloIndicador(PopupSelecao.eTipoSelecao tipoSelecao)
        {
            if (ElementoFactory.GetElemento(tipoSelecao, _virtualDatabase).PermiteFiltroDados)
            {
                var configuracoesDashboardVendas = new ConfiguracoesRelatorioVendas(tipoSelecao);
                var paginaView = new PaginaView(Model.eModulo.RelatorioVendas, configuracoesDashboardVendas, _virtualDatabase.Filtros.ToList(), _vm.Mes);
                AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaView));
                return;
            }
            var configuracoes = new ConfiguracoesDashboardVendas(tipoSelecao);
            var pagina = new PaginaView(Model.eModulo.DashboardVendas, configuracoes, _virtualDatabase.Filtros.ToList(), _vm.Mes);
            AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(pagina));
        }

        /// <summary>
        /// Same pattern as the customer buttons, using the Cidade filter type and the city report
        /// type. The period again runs from the allowed start to the end of the month.
        /// </summary>
        private void BotaoCidadesNovas_Click(object sender, RoutedEventArgs e)
        {
            if (_vm.Mes == null)
            {
                return;
            }
            var ids = _vm.CidadesNovas.Select(c => new Filtro(eTipo.Cidade, c.ID, c.Nome)).ToList();
            ids.AddRange(_virtualDatabase.Filtros.Where(x => x.Tipo != eTipo.Cidade));
            var configRelatorio = new ConfiguracoesRelatorioComposicaoCarteira(eTipoRelatorio.Cidade);
            var paginaRelatorio = new PaginaView(Model.eModulo.RelatorioAtividadeComposicaoCarteira, configRelatorio, ids, new Periodo(_virtualDatabase.PeriodoPermitido.Inicial, _vm.Mes.Final));
            AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaRelatorio));
        }

        /// <summary>
        /// Opens the sales report by state for the new states, with the state filters replaced.
        /// There is no month check here, and null is passed as the period.
        /// </summary>
        private void BotaoEstadosNovos_Click(object sender, RoutedEventArgs e)
        {
            var ids = _vm.EstadosNovos.Select(c => new Filtro(eTipo.Estado, c.ID, c.Nome)).ToList();
            ids.AddRange(_virtualDatabase.Filtros.Where(x => x.Tipo != eTipo.Estado));
            var configRelatorio = new ConfiguracoesRelatorioVendas(PopupSelecao.eTipoSelecao.Estado);
            var paginaRelatorio = new PaginaView(Model.eModulo.RelatorioVendas, configRelatorio, ids, null);
            AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaRelatorio));
        }

        /// <summary>
        /// Same as the state button, but for new representatives, whose filters replace the
        /// existing representative ones.
        /// </summary>
        private void BotaoRepresentantesNovos_Click(object sender, RoutedEventArgs e)
        {
            var ids = _vm.RepresentantesNovos.Select(c => new Filtro(eTipo.Representante, c.ID, c.Nome)).ToList();
            ids.AddRange(_virtualDatabase.Filtros.Where(x => x.Tipo != eTipo.Representante));
            var configRelatorio = new ConfiguracoesRelatorioVendas(PopupSelecao.eTipoSelecao.Representante);
            var paginaRelatorio = new PaginaView(Model.eModulo.RelatorioVendas, configRelatorio, ids, null);
            AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaRelatorio));
        }
        #endregion

        /// <summary>
        /// Only tells the GC to skip finalization. The view model and the event subscriptions are
        /// left untouched.
        /// </summary>
        public void Dispose()
        {
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// UseShellExecute is required on .NET (Core) to open an address in the default browser
        /// rather than treating it as an executable.
        /// </summary>
        private void AjudaSemVendasRecentes_Click(object sender, RoutedEventArgs e)
        {
            Process.Start(new ProcessStartInfo("https://www.cyreren.example/ajuda/nao-visualizo-as-vendas-mais-recentes-no-cyreren/") { UseShellExecute = true });
        }

        /// <summary>
        /// The block's Tag has to hold an eTipoSelecao value. Unboxing throws InvalidCastException
        /// for a different type and NullReferenceException for a null Tag.
        /// </summary>
        private void BotaoIndicadorDia_Click(object sender, RoutedEventArgs e)
        {
            if (sender is not BlocoValorGrande blocoValor)
            {
                return;
            }
            var tipoSelecao = (PopupSelecao.eTipoSelecao) blocoValor.Tag;
            AbreModuloIndicador(tipoSelecao);
        }

        /// <summary>
        /// Same as the large block handler, but for the small blocks.
        /// </summary>
        private void BotaoTotalDia_Click(object sender, RoutedEventArgs e)
        {
            if (sender is not BlocoValorMini blocoValor)
            {
                return;
            }
            var tipoSelecao = (PopupSelecao.eTipoSelecao) blocoValor.Tag;
            AbreModuloIndicador(tipoSelecao);
        }

        /// <summary>
        /// The button's Tag carries a Cliente. The customer filters are replaced by this single
        /// customer, and the page is created through the overload that takes no period.
        /// </summary>
        private void BotaoClienteNovo_Click(object sender, RoutedEventArgs e)
        {
            if (sender is not Button blocoValor)
            {
                return;
            }
            if (blocoValor.Tag is not Cliente cliente)
            {
                return;
            }
            var filtros = _virtualDatabase.Filtros.Where(x => x.Tipo != eTipo.Cliente).ToList();
            filtros.Add(new Filtro(eTipo.Cliente, cliente.ID, cliente.Nome));
            var configuracoesRelatorio = new ConfiguracoesRelatorioVendas(PopupSelecao.eTipoSelecao.Cliente);
            var paginaView = new PaginaView(Model.eModulo.RelatorioVendas, configuracoesRelatorio, filtros);
            AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Opens the full ranking of products by sales value for the selected month.
        /// </summary>
        private void RankingCompleto_Click(object sender, RoutedEventArgs e)
        {
            var filtros = _virtualDatabase.Filtros.ToList();
            var paginaRelatorio = new ConfiguracoesModuloRanking(PopupSelecao.eTipoSelecao.Produto, PopupSelecao.eTipoSelecao.Valor);
            var pagina = new PaginaView(Model.eModulo.Ranking, paginaRelatorio, filtros, _vm.Mes);
            AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(pagina));
        }

        /// <summary>
        /// Opens the sales dashboard with no configuration object, passing the current filters and
        /// the month.
        /// </summary>
        private void IndicadoresDoDia_Click(object sender, RoutedEventArgs e)
        {
            var filtros = _virtualDatabase.Filtros.ToList();
            var pagina = new PaginaView(Model.eModulo.DashboardVendas, null, filtros, _vm.Mes);
            AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(pagina));
        }
        /// <summary>
        /// Unchecks the calendar toggle so its picker closes once a week is chosen.
        /// </summary>
        private void Semana_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            BotaoCalendario.IsChecked = false;   
        }

        /// <summary>
        /// Opens a ranking of representatives measured by customers.
        /// </summary>
        private void RepresentantesComMaisAtendimentos_Click(object sender, RoutedEventArgs e)
        {
            var filtros = _virtualDatabase.Filtros.ToList();
            var config = new ConfiguracoesModuloRanking(PopupSelecao.eTipoSelecao.Representante, PopupSelecao.eTipoSelecao.Cliente);
            var pagina = new PaginaView(Model.eModulo.Ranking, config, filtros, _vm.Mes);
            AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(pagina));
        }

        /// <summary>
        /// Opens a ranking of representatives measured by sales value.
        /// </summary>
        private void RepresentantesMaioresVendas_Click(object sender, RoutedEventArgs e)
        {
            var filtros = _virtualDatabase.Filtros.ToList();
            var config = new ConfiguracoesModuloRanking(PopupSelecao.eTipoSelecao.Representante, PopupSelecao.eTipoSelecao.Valor);
            var pagina = new PaginaView(Model.eModulo.Ranking, config, filtros, _vm.Mes);
            AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(pagina));
        }

        /// <summary>
        /// Opens a ranking of customers measured by sales value.
        /// </summary>
        private void MaioresClientes_Click(object sender, RoutedEventArgs e)
        {
            var filtros = _virtualDatabase.Filtros.ToList();
            var config = new ConfiguracoesModuloRanking(PopupSelecao.eTipoSelecao.Cliente, PopupSelecao.eTipoSelecao.Valor);
            var pagina = new PaginaView(Model.eModulo.Ranking, config, filtros, _vm.Mes);
            AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(pagina));
        }

        /// <summary>
        /// The Tag carries an ItemRanking, and its column type is converted into the ranking's
        /// subject through SelecaoHelpers, so the champion's own category is what gets ranked by
        /// value.
        /// </summary>
        private void CampeaoDaSemana_Click(object sender, RoutedEventArgs e)
        {
            if (sender is not Button button)
            {
                return;
            }
            if (button.Tag is not ItemRanking item)
            {
                return;
            }
            var filtros = _virtualDatabase.Filtros.ToList();
            var config = new ConfiguracoesModuloRanking(SelecaoHelpers.GetTipoRelatorioFromTipoColuna(item.Tipo), PopupSelecao.eTipoSelecao.Valor);
            var pagina = new PaginaView(Model.eModulo.Ranking, config, filtros, _vm.Mes);
            AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(pagina));
        }

        /// <summary>
        /// The calendar toggle is closed even when the sender isn't a PainelMes. This is the only
        /// place in this file that changes _vm.Mes. For example, year 2024 and month 3 build
        /// DateOnly(2024, 3, 1), which is passed to Mes.GetMes. A month outside 1 to 12 would make
        /// the DateOnly constructor throw.
        /// </summary>
        private void PainelMes_DataSelecionadaAlterada(object sender, DataAlteradaEventArgs e)
        {
            BotaoCalendario.IsChecked = false;
            if (sender is not PainelMes painel)
            {
                return;
            }
            _vm.Mes = Cyreren.Helpers.Datas.Mes.GetMes(new DateOnly(painel.AnoMesSelecionado, painel.NumeroMesSelecionado, 1));
        }

        /// <summary>
        /// Same Tag-to-eTipoSelecao dispatch as the day indicators, but for the month blocks.
        /// </summary>
        private void BotaoIndicadorMes_Click(object sender, RoutedEventArgs e)
        {
            if (sender is not BlocoValorGrande blocoValor)
            {
                return;
            }
            var tipoSelecao = (PopupSelecao.eTipoSelecao) blocoValor.Tag;
            AbreModuloIndicador(tipoSelecao);
        }

        /// <summary>
        /// Only closes the calendar toggle; the month itself is applied by the month panel handler.
        /// </summary>
        private void CalendarioMesControl_MesSelecionadoChanged(object sender, MesSelecionadoEventArgs e)
        {
            BotaoCalendario.IsChecked = false;
        }

        /// <summary>
        /// Opens the Pedidos page for the clicked order ID. Existing order filters are removed so
        /// they can't conflict with it.
        /// </summary>
        private void MaioresPedidosControl_PedidoSelecionado(object sender, PedidoClicadoEventArgs e)
        {
            var filtros = _virtualDatabase.Filtros.Where(x => x.Tipo != eTipo.Pedido).ToList();
            var config = new ConfiguracoesPedidosView(e.ID);
            var pagina = new PaginaView(Model.eModulo.Pedidos, config, filtros);
            AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(pagina));
        }

        /// <summary>
        /// Passes the clicked indicator type straight to the shared dispatch method.
        /// </summary>
        private void IndicadoresControl_IndicadorClicado(object sender, IndicadorClicadoEventArgs e)
        {
            AbreModuloIndicador(e.IndicadorSelecionado);
        }

        /// <summary>
        /// Runs on every scroll event: it toggles the top border and checks whether the map should
        /// be loaded yet.
        /// </summary>
        private void ScrollViewer_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            VisibilidadeDaBordaSuperior();
            VisibilidadeDoMapa();

            void VisibilidadeDaBordaSuperior()
            {
                // The border appears once the offset passes 10. For example, an offset of 10 keeps
                // it hidden and an offset of 11 shows it.
                _vm.BordaSuperiorVisivel = e.VerticalOffset > 10;
            }

            void VisibilidadeDoMapa()
            {
                // The map loads at most once. MapaVisivel is set before LoadMapa, so later scroll
                // events return here. It also waits for TelaCarregada, so no map load starts while
                // the first load is still running.
                if (_vm.MapaVisivel)
                {
                    return;
                }
                if (!_vm.TelaCarregada)
                {
                    return;
                }
                if (ScrollControl.IsControlVisible(MapaControl))
                {
                    _vm.MapaVisivel = true;
                    _vm.LoadMapa();
                }
            }
        }

        /// <summary>
        /// Ignores the incoming args and opens the representatives map page for the current month
        /// with the current filters.
        /// </summary>
        private void MapaVendas_AdicionarAba(object sender, AdicionarAbaEventArgs e)
        {
            var mes = _vm.Mes;
            var filtros = _virtualDatabase.Filtros.ToList();
            var pagina = new PaginaView(Model.eModulo.MapaRepresentantes, null, filtros, mes);
            AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(pagina));
        }

        /// <summary>
        /// Raised by the property setters above, only after the value has changed.
        /// </summary>
        protected void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
