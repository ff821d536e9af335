/*
 * A WPF user control for the client-activity dashboard: it wraps a view model built over the
 * shared virtual database and turns button and chart clicks into new report tabs. Data is loaded
 * only through AtualizaAsync, which cancels the previous load's token before starting a new one.
 * Each click handler builds a report configuration, copies the current filters and period, wraps
 * them in a PaginaView and raises AdicionarAba so the host opens the page. Chart-point and
 * per-period handlers swap every client filter for the clients behind the clicked item and keep
 * all other filter types.
 */
using Serilog;
using ValraRen.Model;
using ValraRen.Storages;
using ValraRen.Views.Modulos.AberturasEPerdas.HistoricoAtividade;
using ValraRen.Views.Modulos.Clientes.Atividade;
using ValraRen.Views.Modulos.Desempenho.Ranking;
using ValraRen.Views.Pagina;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using Views.Modulos.AberturasEPerdas.Dashboard.Visualizacoes.Cliente.BlocosComposicaoClientes;
using Views.Modulos.AberturasEPerdas.Dashboard.Visualizacoes.Cliente;
using ValraRen.Views.Controls.PopupSelecao;
using LiveCharts;

namespace ValraRen.Views.Modulos.AberturasEPerdas.Dashboard.Visualizacoes.Cliente
{
    public partial class DashboardAtividadeCliente : UserControl, IVisualizacaoAtividade
    {
        /// <summary>
        /// Created once in the constructor and bound as DataContext; its ClientesAbertosPeriodo,
        /// ClientesPerdidosPeriodo and ClientesRecuperadosPeriodo lists feed the per-period click
        /// handlers.
        /// </summary>
        private readonly DashboardAtividadeClienteViewModel _vm;
        private readonly ValraRen.VirtualDatabase.DataModel.Database _virtualDatabase;
        /// <summary>
        /// Source for the most recent load only; AtualizaAsync replaces it on every refresh.
        /// </summary>
        private System.Threading.CancellationTokenSource _cts;

        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;
        /// <summary>
        /// DataContext is set before InitializeComponent, so the XAML bindings already see the view
        /// model when they are created.
        /// </summary>
        public DashboardAtividadeCliente(ValraRen.VirtualDatabase.DataModel.Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
            _vm = new DashboardAtividadeClienteViewModel(virtualDatabase);
            DataContext = _vm;
            InitializeComponent();
        }

        /// <summary>
        /// Loaded only logs and records telemetry and does not fetch data. The catch matters
        /// because this is async void, and an uncaught exception here would be raised on the
        /// dispatcher.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                Log.Information("Dashboard de atividade por cliente");

                TelemetriaStorage.RegistrarEvento("Dashboard de atividade por cliente");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "Erro ao carregar Dashboard de atividade por cliente");
                TelemetriaStorage.RegistrarErro("Erro ao carregar módulo Dashboard de atividade de cliente");
            }
        }

        /// <summary>
        /// The whole portfolio: all five activity states, Inativo included.
        /// </summary>
        private void ClientesCarteira_Click(object sender, RoutedEventArgs e)
        {
            AbreAbaClientes(eTipoAtividade.Ativo, eTipoAtividade.Novo, eTipoAtividade.Recuperado, eTipoAtividade.QuaseInativo, eTipoAtividade.Inativo);
        }

        /// <summary>
        /// Same as the portfolio button but without Inativo, so only clients that still count as
        /// active.
        /// </summary>
        private void ClientesAtivados_Click(object sender, RoutedEventArgs e)
        {
            AbreAbaClientes(eTipoAtividade.Ativo, eTipoAtividade.Novo, eTipoAtividade.Recuperado, eTipoAtividade.QuaseInativo);
        }

        /// <summary>
        /// Cancelling the old source lets a load that is still running see its token cancelled, and
        /// only the new token reaches Load. Overlapping refreshes therefore leave just the latest
        /// one uncancelled.
        /// </summary>
        public async System.Threading.Tasks.Task AtualizaAsync()
        {
            _cts?.Cancel();
            _cts = new System.Threading.CancellationTokenSource();
            
            await _vm.Load(_cts.Token);
        }

        /// <summary>
        /// Passes no activity types, unlike AbreAbaClientes, which hands its types to the same
        /// configuration class.
        /// </summary>
        private void BotaoVisualizarClientes_Click(object sender, RoutedEventArgs e)
        {
            var configuracoesRelatorio = new ConfiguracoesRelatorioComposicaoCarteira(eTipoRelatorio.Cliente);
            // ToList copies the filter collection, so the tab keeps the filters as they were at
            // click time even if the dashboard's collection changes later.
            var paginaView = new PaginaView(eModulo.RelatorioAtividadeComposicaoCarteira, configuracoesRelatorio, _virtualDatabase.Filtros.ToList(), _virtualDatabase.GetPeriodoSelecionado());
            this.AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Opens the history report limited to Inativo, the same configuration that
        /// BotaoRelatorioClientesPerdidos_Click builds.
        /// </summary>
        private void BotaoHistoricoClientesPerdidos_Click(object sender, RoutedEventArgs e)
        {
            var configuracoesHistorico = new ConfiguracoesHistoricoAtividade(new[] { eTipoAtividade.Inativo }, eVisualizacaoHistoricoAtividade.Cliente);
            var paginaView = new PaginaView(eModulo.RelatorioAtividadeHistorico, configuracoesHistorico, _virtualDatabase.Filtros.ToList(), _virtualDatabase.GetPeriodoSelecionado());
            this.AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Combines openings (Novo), losses (Inativo) and recoveries (Recuperado) in one history
        /// report.
        /// </summary>
        private void BotaoRelatorioCientesAtivadosEPerdidos_Click(object sender, RoutedEventArgs e)
        {
            var configuracoesHistorico = new ConfiguracoesHistoricoAtividade(new[] { eTipoAtividade.Novo, eTipoAtividade.Inativo, eTipoAtividade.Recuperado }, eVisualizacaoHistoricoAtividade.Cliente);
            var paginaView = new PaginaView(eModulo.RelatorioAtividadeHistorico, configuracoesHistorico, _virtualDatabase.Filtros.ToList(), _virtualDatabase.GetPeriodoSelecionado());
            this.AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        private void BotaoVisualizarClientesAbertos_Click(object sender, RoutedEventArgs e)
        {
            var configuracoesHistorico = new ConfiguracoesHistoricoAtividade(new[] { eTipoAtividade.Novo }, eVisualizacaoHistoricoAtividade.Cliente);
            var paginaView = new PaginaView(eModulo.RelatorioAtividadeHistorico, configuracoesHistorico, _virtualDatabase.Filtros.ToList(), _virtualDatabase.GetPeriodoSelecionado());
            this.AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// No configuration object is passed; the AberturaClientesView page receives only the
        /// filters and the selected period.
        /// </summary>
        private void BotaoAberturaRepresentantes_Click(object sender, RoutedEventArgs e)
        {
            var paginaView = new PaginaView(eModulo.AberturaClientesView, null, _virtualDatabase.Filtros.ToList(), _virtualDatabase.GetPeriodoSelecionado());
            this.AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        private void BotaoClientesRecuperados_Click(object sender, RoutedEventArgs e)
        {
            var configuracoesHistorico = new ConfiguracoesHistoricoAtividade(new[] { eTipoAtividade.Recuperado }, eVisualizacaoHistoricoAtividade.Cliente);
            var paginaView = new PaginaView(eModulo.RelatorioAtividadeHistorico, configuracoesHistorico, _virtualDatabase.Filtros.ToList(), _virtualDatabase.GetPeriodoSelecionado());
            this.AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        private void BotaoRelatorioClientesPerdidos_Click(object sender, RoutedEventArgs e)
        {
            var configuracoesHistorico = new ConfiguracoesHistoricoAtividade(new[] { eTipoAtividade.Inativo }, eVisualizacaoHistoricoAtividade.Cliente);
            var paginaView = new PaginaView(eModulo.RelatorioAtividadeHistorico, configuracoesHistorico, _virtualDatabase.Filtros.ToList(), _virtualDatabase.GetPeriodoSelecionado());
            this.AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Pushes the control's rendered width into the view model's LarguraTela on every resize.
        /// </summary>
        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (_vm == null)
                return;
            _vm.LarguraTela = ActualWidth;
        }

        /// <summary>
        /// Builds a filter list for one chart point. Existing client filters are dropped, other
        /// types are kept, and one client filter is added per entry. Example: filters
        /// {Representante 7, Cliente 3} with clients [(5,"A"),(9,"B")] give {Representante 7,
        /// Cliente 5, Cliente 9}. With an empty client list the result has no client filter at all.
        /// Union removes duplicates by Filtro's equality.
        /// </summary>
        private void AbreRelatorioClientes(Periodo periodo, IEnumerable<(int ID, string Nome)> clientes, eTipoAtividade[] tipoAtividade)
        {
            var filtros = this._virtualDatabase.Filtros.Where(x => x.Tipo != eTipo.Cliente)
                .Union(clientes.Select(x => new Filtro(eTipo.Cliente, x.ID, x.Nome))).ToList();

            var configuracoes = new ConfiguracoesHistoricoAtividade(tipoAtividade, eVisualizacaoHistoricoAtividade.Cliente);

            // Uses the period of the clicked item rather than the dashboard's selected period.
            var paginaView = new PaginaView(eModulo.RelatorioAtividadeHistorico, configuracoes, filtros, periodo);
            this.AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Clicks on the openings chart; points whose Instance is not a GraficoItem are ignored.
        /// The report lists that point's clients as Novo.
        /// </summary>
        private void CartesianChart_DataClick(object sender, ChartPoint chartPoint)
        {
            if (chartPoint.Instance is not GraficoItem grafico)
                return;

            AbreRelatorioClientes(grafico.Periodo, 
                                          grafico.Entidades.Select(cliente => (cliente.ID, cliente.Nome)), 
                                          new[] { eTipoAtividade.Novo });
        }

        /// <summary>
        /// Losses chart: same flow as the openings chart, with the report limited to Inativo.
        /// </summary>
        private void CartesianChartPerdidos_DataClick(object sender, ChartPoint chartPoint)
        {
            if (chartPoint.Instance is not GraficoItem grafico)
                return;

            AbreRelatorioClientes(grafico.Periodo, 
                                          grafico.Entidades.Select(cliente => (cliente.ID, cliente.Nome)), 
                                          new[] { eTipoAtividade.Inativo });
        }
        /// <summary>
        /// Recoveries chart: same flow, limited to Recuperado.
        /// </summary>
        private void CartesianChartRecuperados_DataClick(object sender, ChartPoint chartPoint)
        {
            if (chartPoint.Instance is not GraficoItem grafico)
                return;

            AbreRelatorioClientes(grafico.Periodo, 
                                          grafico.Entidades.Select(cliente => (cliente.ID, cliente.Nome)), 
                                          new[] { eTipoAtividade.Recuperado });
        }

        /// <summary>
        /// Same filter swap as AbreRelatorioClientes, but the clients come from the view model's
        /// period list and the period is the dashboard's selected one, not a chart point's.
        /// </summary>
        private void ClientesAbertosPeriodo_Click(object sender, RoutedEventArgs e)
        {
          IEnumerable<ValraRen.VirtualDatabase.DataModel.Cliente> clientes = _vm.ClientesAbertosPeriodo;
          // Lazy query; it is evaluated by the ToList call in the PaginaView construction below.
          IEnumerable<Filtro> filtros = _virtualDatabase.Filtros.Where(filtro => filtro.Tipo != eTipo.Cliente)
                                                               .Union(clientes.Select(cliente => new Filtro(eTipo.Cliente, cliente.ID, cliente.Nome)));

          var configuracoesHistoricoAtividade = new ConfiguracoesHistoricoAtividade(new[] { eTipoAtividade.Novo }, eVisualizacaoHistoricoAtividade.Cliente);
          var paginaView = new PaginaView(eModulo.RelatorioAtividadeHistorico, configuracoesHistoricoAtividade, filtros.ToList(), _virtualDatabase.GetPeriodoSelecionado());
          this.AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Lost clients for the selected period, reported as Inativo.
        /// </summary>
        private void ClientesPerdidosPeriodo_Click(object sender, RoutedEventArgs e)
        {
          IEnumerable<ValraRen.VirtualDatabase.DataModel.Cliente> clientes = _vm.ClientesPerdidosPeriodo;
          IEnumerable<Filtro> filtros = _virtualDatabase.Filtros.Where(filtro => filtro.Tipo != eTipo.Cliente)
                                                               .Union(clientes.Select(cliente => new Filtro(eTipo.Cliente, cliente.ID, cliente.Nome)));

          var configuracoesHistoricoAtividade = new ConfiguracoesHistoricoAtividade(new[] { eTipoAtividade.Inativo }, eVisualizacaoHistoricoAtividade.Cliente);
          var paginaView = new PaginaView(eModulo.RelatorioAtividadeHistorico, configuracoesHistoricoAtividade, filtros.ToList(), _virtualDatabase.GetPeriodoSelecionado());
          this.AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Recovered clients for the selected period, reported as Recuperado.
        /// </summary>
        private void ClientesRecuperadosNoPeriodo_Click(object sender, RoutedEventArgs e)
        {
          IEnumerable<ValraRen.VirtualDatabase.DataModel.Cliente> clientes = _vm.ClientesRecuperadosPeriodo;
          IEnumerable<Filtro> filtros = _virtualDatabase.Filtros.Where(filtro => filtro.Tipo != eTipo.Cliente)
                                                               .Union(clientes.Select(cliente => new Filtro(eTipo.Cliente, cliente.ID, cliente.Nome)));

          var configuracoesHistoricoAtividade = new ConfiguracoesHistoricoAtividade(new[] { eTipoAtividade.Recuperado }, eVisualizacaoHistoricoAtividade.Cliente);
          var paginaView = new PaginaView(eModulo.RelatorioAtividadeHistorico, configuracoesHistoricoAtividade, filtros.ToList(), _virtualDatabase.GetPeriodoSelecionado());

          this.AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }
        /// <summary>
        /// The balance chart carries no client list, so an empty list is passed. This only removes
        /// existing client filters, and the report shows all three movement types for the clicked
        /// period.
        /// </summary>
        private void CartesianChartSaldo_DataClick(object sender, ChartPoint chartPoint)
        {
            if (chartPoint.Instance is not GraficoSaldoItem grafico)
                return;

            AbreRelatorioClientes(grafico.Periodo, new List<(int ID, string Nome)>(), 
                                          new[] { eTipoAtividade.Recuperado, eTipoAtividade.Novo, eTipoAtividade.Inativo });
        }

        /// <summary>
        /// Opens the ranking module with Cliente as the first selection and TempoDeVidaCliente as
        /// the second, using the current filters and period.
        /// </summary>
        private void TempoDeVida_Click(object sender, RoutedEventArgs e)
        {
            var configuracoesRanking = new ConfiguracoesModuloRanking(eTipoSelecao.Cliente, eTipoSelecao.TempoDeVidaCliente);
            var paginaView = new PaginaView(eModulo.Ranking, configuracoesRanking, _virtualDatabase.Filtros.ToList(), _virtualDatabase.GetPeriodoSelecionado());
            AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Same ranking module, with LTV as the second selection.
        /// </summary>
        private void LTV_Click(object sender, RoutedEventArgs e)
        {
            var configuracoesRanking = new ConfiguracoesModuloRanking(eTipoSelecao.Cliente, eTipoSelecao.LTV);
            var paginaView = new PaginaView(eModulo.Ranking, configuracoesRanking, _virtualDatabase.Filtros.ToList(), _virtualDatabase.GetPeriodoSelecionado());
            AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Raised by the composition blocks control; opens the portfolio report for the single
        /// activity type carried in the event args.
        /// </summary>
        private void BlocosComposicaoClientesControl_ExibirClientes(object sender, ExibirClientesEventArgs e)
        {
            AbreAbaClientes(e.TipoAtividade);
        }

        /// <summary>
        /// Shared by the portfolio buttons and the blocks event. The params array lets each caller
        /// pass one or several activity types to the composition report configuration.
        /// </summary>
        private void AbreAbaClientes(params eTipoAtividade[] tiposAtividade)
        {
            var configuracoesAtivos = new ConfiguracoesRelatorioComposicaoCarteira(eTipoRelatorio.Cliente, tiposAtividade);
            var paginaView          = new PaginaView(eModulo.RelatorioAtividadeComposicaoCarteira, configuracoesAtivos, _virtualDatabase.Filtros.ToList(), _virtualDatabase.GetPeriodoSelecionado());

            this.AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }
    }
}
