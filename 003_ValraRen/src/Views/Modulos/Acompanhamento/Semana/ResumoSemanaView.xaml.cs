/*
 * Shows a weekly sales summary and turns clicks on its cards into new report tabs. The constructor
 * creates a ResumoSemanaVM over the shared Database and makes it the DataContext before the XAML
 * is built. On Loaded the control awaits Atualiza, which runs the view model's LoadData. Most
 * click handlers build a list of Filtro objects from the view model's lists or the clicked item,
 * keep the database's other active filters, and wrap them with a report config and period in a
 * PaginaView. They raise AdicionarAba with it. Scrolling updates a top-border flag and loads the
 * map the first time it scrolls into view.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using ValraRen.Helpers;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using Cliente = ValraRen.VirtualDatabase.DataModel.Cliente;
using Representante = ValraRen.VirtualDatabase.DataModel.Representante;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.BlocoValor;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas;
using ValraRen.Views.Modulos.Clientes.Atividade;
using ValraRen.Views.Modulos.Desempenho.Ranking;
using ValraRen.Views.Modulos.Historico.EvolucaoVendas;
using ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs;
using Cyreren.Services.Model;
using Serilog;
using ValraRen.Views.Modulos.Vendas.Pedidos;
using ValraRen.Views.Pagina;
using ValraRen.Helpers.Extensions;
using ValraRen.VirtualDatabase;
using ValraRen.VirtualDatabase.Services;
using Controls.Indicadores;
using ValraRen.Views.Modulos.Acompanhamento.Controls.MaioresPedidos;
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Modulos.Acompanhamento.Semana
{
    public partial class ResumoSemanaView : UserControl, IModulo, INotifyPropertyChanged
    {
        /// <summary>
        /// View model created once in the constructor and bound as DataContext; handlers read the
        /// selected week (Semana) and the new, recovered and inactive entity lists from it.
        /// </summary>
        private readonly ResumoSemanaVM _vm;

        public eModulo TipoModulo => eModulo.ResumoVendasSemana;
        public string Nome => "Resumo da Semana";
        public ImageSource Icone => (ImageSource)FindResource("IconeMenuSemana");
        public bool PermiteFiltros => true;
        public bool PermiteData => false;

        public bool TelaCheia { get; set; }
        public bool EstaProcessando { get; set; }
        public bool TelaGrande { get; set; }
        public bool PossuiResultado => true;

        public double LarguraMinimaTelaGrande { get; set; } = 800;

        /// <summary>
        /// Pushes the current TelaGrande value into the view model; the guard just returns when no
        /// view model exists yet.
        /// </summary>
        public void OnTelaGrandeChanged()
        {
            if (_vm == null)
                return;

            _vm.TelaGrande = TelaGrande;
        }

        /// <summary>
        /// Source of the active Filtros and of PeriodoPermitido, which the click handlers merge
        /// into the filters and periods of the tabs they open.
        /// </summary>
        private readonly Database _virtualDatabase;

        public event EventHandler<NavegarModuloEventArgs> NavegarParaModulo;
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosRapidosAlterados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;
        public event PropertyChangedEventHandler PropertyChanged;

        public ResumoSemanaView(Database virtualDatabase)
        {
            // At this point TelaGrande still has its default value, because the constructor has
            // not set it; later changes reach the view model only through OnTelaGrandeChanged.
            _vm = new ResumoSemanaVM(virtualDatabase)
            {
                TelaGrande = TelaGrande
            };

            // Set before InitializeComponent, so bindings declared in the XAML resolve against the
            // view model as the controls are created.
            this.DataContext = _vm;

            _virtualDatabase = virtualDatabase;

            // Relays the view model's tab requests through this control's own AdicionarAba event,
            // keeping the original sender and arguments.
            _vm.AdicionarAba += (sender, e) =>
            {
                AdicionarAba?.Invoke(sender, e);
            };

            this.InitializeComponent();
        }

        /// <summary>
        /// The async void Loaded handler catches everything, so no exception escapes to the
        /// dispatcher. Atualiza already catches LoadData failures, so this catch only sees errors
        /// thrown around that call.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {

            Log.Information("[Resumo da Semana]: Iniciando");
            try
            {
                // Atualiza does not rethrow, so the telemetry event and the success log below run
                // even when loading the data failed.
                await Atualiza();

                TelemetriaStorage.RegistrarEvento("Resumo de Vendas - Semana");
                Log.Information("[Resumo da Semana]: Carregado com sucesso");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Resumo da Semana]: Erro");
                MessageBox.Show($"Houve um problema ao carregar o Resumo do Dia.\n\nSe o problema persistir, tente reinstalar o Cyreren.", "Erro");
            }
            finally
            {
                Log.Information("[Resumo da Semana]: Finalizado");
            }
        }

        /// <summary>
        /// Loads the view model data. Any failure is logged with the module name and sent to
        /// telemetry, and the method then returns normally.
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
                TelemetriaStorage.RegistrarErro($"Erro ao carregar módulo {Nome}");
            }
        }

        /// <summary>
        /// Needs a selected week, because the report period ends at Semana.Final.
        /// </summary>
        private void BotaoClientesNovos_Click(object sender, RoutedEventArgs e)
        {
            if (_vm.Semana == null)
                return;

            // One client filter per new client. Any client filters already active are dropped and
            // all filters of other types are appended, so the clicked list takes their place. An
            // empty list leaves only the other filters.
            var filtroClientes = _vm.ClientesNovos
                .Select(c => new Filtro(eTipo.Cliente, c.ID, c.Nome))
                .ToList();

            filtroClientes.AddRange(_virtualDatabase.Filtros.Where(filtro => filtro.Tipo != eTipo.Cliente));

            var config = new ConfiguracoesRelatorioComposicaoCarteira(eTipoRelatorio.Cliente);

            // The period runs from the start of the database's allowed period to the last day of
            // the selected week, so the report covers everything up to that week.
            var paginaView = new PaginaView(eModulo.RelatorioAtividadeComposicaoCarteira, config, filtroClientes,
                new Periodo(_virtualDatabase.PeriodoPermitido.Inicial,  _vm.Semana.Final));

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }
        /// <summary>
        /// Same flow as the new-clients button, fed from the view model's recovered clients.
        /// </summary>
        private void BotaoClientesRecuperados_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            if (_vm.Semana == null)
                return;

            var filtroClientes = _vm.ClientesRecuperados
                .Select(c => new Filtro(eTipo.Cliente, c.ID, c.Nome))
                .ToList();

            filtroClientes.AddRange(_virtualDatabase.Filtros.Where(filtro => filtro.Tipo != eTipo.Cliente));

            var config = new ConfiguracoesRelatorioComposicaoCarteira(eTipoRelatorio.Cliente);

            var paginaView = new PaginaView(eModulo.RelatorioAtividadeComposicaoCarteira, config, filtroClientes,
                new Periodo(_virtualDatabase.PeriodoPermitido.Inicial, _vm.Semana.Final));

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Same flow again, fed from the inactive clients.
        /// </summary>
        private void BotaoClientesInativos_Click(object sender, RoutedEventArgs e)
        {
            if (_vm.Semana == null)
                return;

            var filtroClientes = _vm.ClientesInativos
                .Select(c => new Filtro(eTipo.Cliente, c.ID, c.Nome))
                .ToList();

            filtroClientes.AddRange(_virtualDatabase.Filtros.Where(filtro => filtro.Tipo != eTipo.Cliente));

            var config = new ConfiguracoesRelatorioComposicaoCarteira(eTipoRelatorio.Cliente);

            var paginaView = new PaginaView(eModulo.RelatorioAtividadeComposicaoCarteira, config, filtroClientes,
                new Periodo(_virtualDatabase.PeriodoPermitido.Inicial, _vm.Semana.Final));

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Opens the sales report grouped by order for the selected week, carrying every active
        /// filter unchanged. Unlike the client buttons, it does not check Semana for null first.
        /// </summary>
        private void BotaoTodosOsPedidosDoDia_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            var config = new ConfiguracoesRelatorioVendas(eTipoSelecao.Pedido);

            var paginaView = new PaginaView(eModulo.RelatorioVendas, config, _virtualDatabase.Filtros.ToList(), _vm.Semana);

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Opens a sales report for the indicator when its element allows data filtering, and the
        /// sales dashboard otherwise. Both get all active filters and the selected week.
        /// </summary>
        private void AbreModuloIndicador(eTipoSelecao tipoSelecao)
        {
            var elemento = ElementoFactory.GetElemento(tipoSelecao, _virtualDatabase);

            if (elemento.PermiteFiltroDados)
            {
                var config = new ConfiguracoesRelatorioVendas(tipoSelecao);

                var paginaView = new PaginaView(eModulo.RelatorioVendas, config, _virtualDatabase.Filtros.ToList(), _vm.Semana);

                AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
            }
            else
            {
                var config = new ConfiguracoesDashboardVendas(tipoSelecao);

                var paginaView = new PaginaView(eModulo.DashboardVendas, config, _virtualDatabase.Filtros.ToList(), _vm.Semana);

                AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
            }
        }
        /// <summary>
        /// Works like the client buttons but with city filters. Active city filters are replaced by
        /// the new cities, and the period again ends with the selected week.
        /// </summary>
        private void BotaoCidadesNovas_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            if (_vm.Semana == null)
                return;

            var filtroCidades = _vm.CidadesNovas
                .Select(c => new Filtro(eTipo.Cidade, c.ID, c.Nome))
                .ToList();


            filtroCidades.AddRange(_virtualDatabase.Filtros.Where(x => x.Tipo != eTipo.Cidade));

            var config = new ConfiguracoesRelatorioComposicaoCarteira(eTipoRelatorio.Cidade);

            var paginaView = new PaginaView(eModulo.RelatorioAtividadeComposicaoCarteira, config, filtroCidades,
                new Periodo(_virtualDatabase.PeriodoPermitido.Inicial, _vm.Semana.Final));

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Replaces state filters with the new states and opens a sales report by state. No period
        /// is passed, so the selected week is not checked here.
        /// </summary>
        private void BotaoEstadosNovos_Click(object sender, RoutedEventArgs e)
        {
            var filtro = _vm.EstadosNovos
                .Select(c => new Filtro(eTipo.Estado, c.ID, c.Nome))
                .ToList();


            filtro.AddRange(_virtualDatabase.Filtros.Where(x => x.Tipo != eTipo.Estado));

            var config = new ConfiguracoesRelatorioVendas(eTipoSelecao.Estado);

            var paginaView = new PaginaView(eModulo.RelatorioVendas, config, filtro);

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Same as the states button, for new representatives: representative filters are replaced,
        /// and no period is passed.
        /// </summary>
        private void BotaoRepresentantesNovos_Click(object sender, System.Windows.RoutedEventArgs e)
        {

            var filtro = _vm.RepresentantesNovos
                .Select(c => new Filtro(eTipo.Representante, c.ID, c.Nome))
                .ToList();


            filtro.AddRange(_virtualDatabase.Filtros.Where(x => x.Tipo != eTipo.Representante));

            var config = new ConfiguracoesRelatorioVendas(eTipoSelecao.Representante);

            var paginaView = new PaginaView(eModulo.RelatorioVendas, config, filtro);

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        public void Dispose()
        {

        }

        /// <summary>
        /// The button's Tag must hold an eTipoSelecao value; the direct cast fails for any other
        /// Tag.
        /// </summary>
        private void BotaoIndicadorDia_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            if (sender is not BlocoValorGrande btnSender)
                return;

            var tipoSelecao = (eTipoSelecao) btnSender.Tag;

            AbreModuloIndicador(tipoSelecao);
        }

        /// <summary>
        /// Opens a sales report by client for the single client stored in the button's Tag. The
        /// other active filters come first and the client filter is appended in place of any
        /// existing client filters.
        /// </summary>
        private void BotaoClienteNovo_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            if (sender is not Button btnSender)
                return;

            if (btnSender.Tag is not Cliente cliente)
                return;

            var filtro = _virtualDatabase.Filtros.Where(x => x.Tipo != eTipo.Cliente).ToList();

            filtro.Add(new Filtro(eTipo.Cliente, cliente.ID, cliente.Nome));

            var config = new ConfiguracoesRelatorioVendas(eTipoSelecao.Cliente);

            var paginaView = new PaginaView(eModulo.RelatorioVendas, config, filtro);

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        private void DatePicker_SelectedDateChanged(object sender, SelectionChangedEventArgs e)
        {
        }

        /// <summary>
        /// Product ranking ordered by value for the selected week, with all active filters.
        /// </summary>
        private void RankingCompleto_Click(object sender, RoutedEventArgs e)
        {
            var filtros = _virtualDatabase.Filtros.ToList();

            var config = new ConfiguracoesModuloRanking(eTipoSelecao.Produto, eTipoSelecao.Valor);
            var paginaView = new PaginaView(eModulo.Ranking, config, filtros, _vm.Semana);

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        private void IndicadoresDoDia_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            var filtros = _virtualDatabase.Filtros.ToList();

            // Passes no config, so the dashboard opens with whatever PaginaView does for a null
            // config.
            var paginaView = new PaginaView(eModulo.DashboardVendas, null, filtros, _vm.Semana);

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        private void Semana_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {

        }
        /// <summary>
        /// Ranks representatives by clients served in the selected week.
        /// </summary>
        private void RepresentantesComMaisAtendimentos_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            var filtros = _virtualDatabase.Filtros.ToList();

            var config = new ConfiguracoesModuloRanking(eTipoSelecao.Representante, eTipoSelecao.Cliente);
            var paginaView = new PaginaView(eModulo.Ranking, config, filtros, _vm.Semana);

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Ranks representatives by sales value in the selected week.
        /// </summary>
        private void RepresentantesMaioresVendas_Click(object sender, RoutedEventArgs e)
        {
            var filtros = _virtualDatabase.Filtros.ToList();
            var config = new ConfiguracoesModuloRanking(eTipoSelecao.Representante, eTipoSelecao.Valor);
            var paginaView = new PaginaView(eModulo.Ranking, config, filtros, _vm.Semana);

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Ranks clients by sales value in the selected week.
        /// </summary>
        private void MaioresClientes_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            var filtros = _virtualDatabase.Filtros.ToList();
            var config = new ConfiguracoesModuloRanking(eTipoSelecao.Cliente, eTipoSelecao.Valor);
            var paginaView = new PaginaView(eModulo.Ranking, config, filtros, _vm.Semana);

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Opens a value ranking whose dimension comes from the clicked item's column type, mapped
        /// through SelecaoHelpers.
        /// </summary>
        private void CampeaoDaSemana_Click(object sender, RoutedEventArgs e)
        {
            if (sender is not Button btnSender)
                return;

            if (btnSender.Tag is not ItemRanking itemRanking)
                return;

            var filtros = _virtualDatabase.Filtros.ToList();
            var config = new ConfiguracoesModuloRanking(SelecaoHelpers.GetTipoRelatorioFromTipoColuna(itemRanking.Tipo), eTipoSelecao.Valor);
            var paginaView = new PaginaView(eModulo.Ranking, config, filtros, _vm.Semana);

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Opens the weekly sales evolution by client for the representative stored in the button's
        /// Tag.
        /// </summary>
        private void HistoricoRepresentante_Click(object sender, RoutedEventArgs e)
        {
            if (_vm.Semana == null)
                return;

            if (sender is not Button btnSender)
                return;

            if (btnSender.Tag is not Representante representante)
                return;

            var filtros = _virtualDatabase.Filtros.ToList();

            // Replaces any representative filters with the clicked one and keeps every other
            // active filter.
            filtros.RemoveAll(filtro => filtro.Tipo == eTipo.Representante);
            filtros.Add(new Filtro(eTipo.Representante, representante.ID, representante.Nome));

            var config = new ConfiguracoesEvolucaoVendas(eTipoSelecao.Semana, eTipoSelecao.Cliente);

            // The window looks back 300 days from the end of the selected week; for a week ending
            // on day D it covers D minus 300 days through D.
            var periodo = new Periodo(_vm.Semana.Final.AddDays(-300), _vm.Semana.Final);

            var paginaView = new PaginaView(eModulo.EvolucaoDeVendas, config, filtros, periodo);

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Raises NavegarParaModulo to switch to the monthly summary instead of opening a tab.
        /// </summary>
        private void ResumoMes_Click(object sender, RoutedEventArgs e)
        {
            NavegarParaModulo?.Invoke(this, new NavegarModuloEventArgs(eModulo.ResumoVendasMes));
        }

        /// <summary>
        /// Opens the clicked order by its ID. Active order filters are dropped and all other
        /// filters are kept.
        /// </summary>
        private void MaioresPedidosControl_PedidoSelecionado(object sender, PedidoClicadoEventArgs e)
        {
            var filtros = _virtualDatabase.Filtros
                .Where(x => x.Tipo != eTipo.Pedido)
                .ToList();

            var config = new ConfiguracoesPedidosView(e.ID);

            var paginaView = new PaginaView(eModulo.Pedidos, config, filtros);

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Indicator clicks go through the same report-or-dashboard choice as the indicator
        /// buttons.
        /// </summary>
        private void IndicadoresControl_IndicadorClicado(object sender, IndicadorClicadoEventArgs e)
        {
            AbreModuloIndicador(e.IndicadorSelecionado);
        }

        /// <summary>
        /// Both checks run on every scroll event, whatever the scroll direction.
        /// </summary>
        private void ScrollViewer_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            VisibilidadeDaBordaSuperior();
            VisibilidadeDoMapa();

            return;

            void VisibilidadeDaBordaSuperior()
            {
                // The border shows once the content is scrolled more than 10 units down: an offset
                // of 12 sets it, while an offset of 10 clears it.
                _vm.BordaSuperiorVisivel = e.VerticalOffset > 10;
            }

            void VisibilidadeDoMapa()
            {
                // The map loads at most once. After MapaVisivel is set, every later scroll skips
                // the check, and nothing happens until the view model reports TelaCarregada.
                if (_vm.MapaVisivel)
                    return;

                if (!_vm.TelaCarregada)
                    return;

                var mapaVisivel = ScrollControl.IsControlVisible(MapaControl);

                if (!mapaVisivel)
                    return;

                // The flag is set before LoadMapa, so scroll events that arrive while the map is
                // loading do not start a second load.
                _vm.MapaVisivel = true;

                _vm.LoadMapa();
            }
        }

        /// <summary>
        /// Ignores the incoming arguments and opens the representatives map itself, with all active
        /// filters and the selected week.
        /// </summary>
        private void MapaVendas_AdicionarAba(object sender, AdicionarAbaEventArgs e)
        {
            var period = _vm.Semana;
            var config = new PaginaView(eModulo.MapaRepresentantes, null, _virtualDatabase.Filtros.ToList(), period);

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(config));
        }
    }
}
