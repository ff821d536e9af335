/*
 * Dashboard panel that shows customer opening, loss and recovery activity grouped by city, and
 * lets the user drill down into reports. A view model built from the shared virtual database feeds
 * the charts. Every button and chart-point handler follows the same path: it builds a report
 * configuration, pairs it with filters and a period taken from that database, wraps both in a
 * PaginaView, and raises AdicionarAba so the host can open the report as a new tab. Drill-downs
 * from specific cities first swap any sidebar city filters for the clicked cities.
 */
using LiveCharts;
using LiveChartsCore.Defaults;
using LiveChartsCore.SkiaSharpView;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.VirtualDatabase.Model;
using ValraRen.Storages;
using ValraRen.Views.Modulos.Clientes.Atividade;
using ValraRen.Views.Pagina;
using Cyreren.Services.Model;
using ValraRen.Views.Modulos.AberturasEPerdas.HistoricoAtividade;
using Serilog;

namespace ValraRen.Views.Modulos.AberturasEPerdas.Dashboard.Visualizacoes.Cidade
{
    public partial class DashboardAtividadeCidade : UserControl, IVisualizacaoAtividade
    {
        /// <summary>
        /// View model the XAML binds to. It is created in the constructor from the same database
        /// the handlers read filters and periods from, so the charts and the drill-downs reflect
        /// the same data.
        /// </summary>
        private readonly DashboardAtividadeCidadeViewModel _vm;
        private readonly VirtualDatabase.DataModel.Database _virtualDatabase;
        private readonly Usuario _usuario;
        private readonly string _token;

        /// <summary>
        /// Raised with a ready-built page for the host to open as a tab. The null-conditional
        /// invokes mean a click does nothing visible when no host has subscribed.
        /// </summary>
        public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;

        /// <summary>
        /// The DataContext is set before InitializeComponent so the bindings in the XAML resolve
        /// against the view model as soon as the elements are created. User and token are read once
        /// from the session at construction.
        /// </summary>
        public DashboardAtividadeCidade(VirtualDatabase.DataModel.Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
            _usuario = SessionSettings.Usuario;
            _token = SessionSettings.Token;

            _vm = new DashboardAtividadeCidadeViewModel(virtualDatabase);

            DataContext = _vm;
            InitializeComponent();
        }

        /// <summary>
        /// Only records that the dashboard was shown. Data loading is not done here; it happens
        /// through AtualizaAsync.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                Log.Information("Dashboard de atividade por cidade");
                TelemetriaStorage.RegistrarEvento("Dashboard de atividade por cidade");
            }
            catch (Exception error)
            {
                Log.Error(error, "Erro ao carregar Dashboard de atividade por cidade");
                TelemetriaStorage.RegistrarErro("Erro ao carregar módulo Dashboard de atividade de cidade");
            }
        }

        /// <summary>
        /// Opens the wallet-composition report by city with no activity types passed, which is the
        /// same request BotaoVisualizarCidades_Click builds. The filter list is copied with ToList,
        /// so later changes to the sidebar filters do not alter the tab already opened.
        /// </summary>
        private void CidadesCarteira_Click(object sender, RoutedEventArgs e)
        {
            ConfiguracoesRelatorioComposicaoCarteira configuracoes = new ConfiguracoesRelatorioComposicaoCarteira(
                eTipoRelatorio.Cidade);

            PaginaView paginaView = new PaginaView(
                eModulo.RelatorioAtividadeComposicaoCarteira,
                configuracoes,
                _virtualDatabase.Filtros.ToList(),
                _virtualDatabase.GetPeriodoSelecionado());

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Opens the wallet-composition report limited to the active, new, recovered and
        /// almost-inactive activity types. BotaoVisualizarCidadesAtivados_Click passes the same
        /// four types in a different order.
        /// </summary>
        private void CidadesAtivados_Click(object sender, RoutedEventArgs e)
        {
            ConfiguracoesRelatorioComposicaoCarteira configuracoes = new ConfiguracoesRelatorioComposicaoCarteira(eTipoRelatorio.Cidade, new[] { eTipoAtividade.Ativo, eTipoAtividade.Novo, eTipoAtividade.Recuperado, eTipoAtividade.QuaseInativo });

            PaginaView paginaView = new PaginaView(
                eModulo.RelatorioAtividadeComposicaoCarteira,
                configuracoes,
                _virtualDatabase.Filtros.ToList(),
                _virtualDatabase.GetPeriodoSelecionado());

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Reloads the dashboard by awaiting the view model's Load. The charts refresh through the
        /// bindings on the view model.
        /// </summary>
        public async Task AtualizaAsync()
        {
            await _vm.Load();
        }

        private void BotaoVisualizarCidades_Click(object sender, RoutedEventArgs e)
        {
            ConfiguracoesRelatorioComposicaoCarteira configuracoes = new ConfiguracoesRelatorioComposicaoCarteira(
                eTipoRelatorio.Cidade);

            PaginaView paginaView = new PaginaView(
                eModulo.RelatorioAtividadeComposicaoCarteira,
                configuracoes,
                _virtualDatabase.Filtros.ToList(),
                _virtualDatabase.GetPeriodoSelecionado());

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        private void BotaoVisualizarCidadesAtivados_Click(object sender, RoutedEventArgs e)
        {
            ConfiguracoesRelatorioComposicaoCarteira configuracoes = new ConfiguracoesRelatorioComposicaoCarteira(eTipoRelatorio.Cidade, new[] { eTipoAtividade.Ativo, eTipoAtividade.Novo, eTipoAtividade.QuaseInativo, eTipoAtividade.Recuperado });

            PaginaView paginaView = new PaginaView(
                eModulo.RelatorioAtividadeComposicaoCarteira,
                configuracoes,
                _virtualDatabase.Filtros.ToList(),
                _virtualDatabase.GetPeriodoSelecionado());

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Opens the activity history by city for inactive customers only.
        /// BotaoRelatorioCidadesPerdidos_Click builds the identical request.
        /// </summary>
        private void BotaoHistoricoCidadesPerdidos_Click(object sender, RoutedEventArgs e)
        {
            ConfiguracoesHistoricoAtividade configuracoes = new ConfiguracoesHistoricoAtividade(
                new eTipoAtividade[] { eTipoAtividade.Inativo },
                eVisualizacaoHistoricoAtividade.Cidade);

            PaginaView paginaView = new PaginaView(
                eModulo.RelatorioAtividadeHistorico,
                configuracoes,
                _virtualDatabase.Filtros.ToList(),
                _virtualDatabase.GetPeriodoSelecionado());

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }
        /// <summary>
        /// Opens the history with new, inactive and recovered types together, so openings, losses
        /// and recoveries appear side by side in one report.
        /// </summary>
        private void BotaoRelatorioCientesAtivadosEPerdidos_Click(object sender, RoutedEventArgs e)
        {
            ConfiguracoesHistoricoAtividade configuracoes = new ConfiguracoesHistoricoAtividade(
                new eTipoAtividade[] { eTipoAtividade.Novo, eTipoAtividade.Inativo, eTipoAtividade.Recuperado },
                eVisualizacaoHistoricoAtividade.Cidade);

            PaginaView paginaView = new PaginaView(
                eModulo.RelatorioAtividadeHistorico,
                configuracoes,
                _virtualDatabase.Filtros.ToList(),
                _virtualDatabase.GetPeriodoSelecionado());

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        private void BotaoVisualizarCidadesAbertos_Click(object sender, RoutedEventArgs e)
        {
            ConfiguracoesHistoricoAtividade configuracoes = new ConfiguracoesHistoricoAtividade(
                new eTipoAtividade[] { eTipoAtividade.Novo },
                eVisualizacaoHistoricoAtividade.Cidade);

            PaginaView paginaView = new PaginaView(
                eModulo.RelatorioAtividadeHistorico,
                configuracoes,
                _virtualDatabase.Filtros.ToList(),
                _virtualDatabase.GetPeriodoSelecionado());

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Opens the customer-opening view with a null configuration. Only the current filters and
        /// period are passed to it.
        /// </summary>
        private void BotaoAberturaRepresentantes_Click(object sender, RoutedEventArgs e)
        {
            PaginaView paginaView = new PaginaView(
                eModulo.AberturaClientesView,
                null,
                _virtualDatabase.Filtros.ToList(),
                _virtualDatabase.GetPeriodoSelecionado());

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        private void BotaoCidadesRecuperados_Click(object sender, RoutedEventArgs e)
        {
            ConfiguracoesHistoricoAtividade configuracoes = new ConfiguracoesHistoricoAtividade(
                new eTipoAtividade[] { eTipoAtividade.Recuperado },
                eVisualizacaoHistoricoAtividade.Cidade);

            PaginaView paginaView = new PaginaView(
                eModulo.RelatorioAtividadeHistorico,
                configuracoes,
                _virtualDatabase.Filtros.ToList(),
                _virtualDatabase.GetPeriodoSelecionado());

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        private void BotaoRelatorioCidadesPerdidos_Click(object sender, RoutedEventArgs e)
        {
            ConfiguracoesHistoricoAtividade configuracoes = new ConfiguracoesHistoricoAtividade(
                new eTipoAtividade[] { eTipoAtividade.Inativo },
                eVisualizacaoHistoricoAtividade.Cidade);

            PaginaView paginaView = new PaginaView(
                eModulo.RelatorioAtividadeHistorico,
                configuracoes,
                _virtualDatabase.Filtros.ToList(),
                _virtualDatabase.GetPeriodoSelecionado());

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Pushes the control's rendered width into the view model on each resize, so
        /// width-dependent layout values in the view model stay current. The guard returns early if
        /// the view model is not yet assigned.
        /// </summary>
        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (_vm == null)
                return;

            _vm.LarguraTela = ActualWidth;
        }

        /// <summary>
        /// Shared drill-down for chart clicks. It uses the period passed in from the clicked point
        /// instead of the globally selected period.
        /// </summary>
        private void AbreRelatorioCidades(Periodo periodo, IEnumerable<(int ID, string Nome)> cidades, eTipoAtividade[] tipoAtividade)
        {
            // Drops every city filter from the sidebar so that only the clicked cities restrict
            // the report. Filters of other types are kept. Example: the sidebar has {Cidade A,
            // Representante X} and the click passes cities B and C; the tab receives
            // {Representante X, Cidade B, Cidade C}.
            IEnumerable<Filtro> filtrosLaterais = _virtualDatabase.Filtros.Where(x => x.Tipo != Cyreren.Services.Model.eTipo.Cidade);
            IEnumerable<Filtro> filtrosCidade = cidades.Select(x => new Filtro(Cyreren.Services.Model.eTipo.Cidade, x.ID, x.Nome));

            // If the cities sequence is empty, the result holds only the non-city filters, so the
            // report is not restricted to any city.
            List<Filtro> filtros = filtrosLaterais.Union(filtrosCidade).ToList();

            ConfiguracoesHistoricoAtividade configuracoes = new ConfiguracoesHistoricoAtividade(
                tipoAtividade,
                eVisualizacaoHistoricoAtividade.Cidade);

            PaginaView paginaView = new PaginaView(
                eModulo.RelatorioAtividadeHistorico,
                configuracoes,
                filtros,
                periodo);

            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Clicks on points whose Instance is not a GraficoItem are ignored. Otherwise the point's
        /// cities are mapped to (ID, Nome) pairs and opened as new-customer history for that
        /// point's period.
        /// </summary>
        private void CartesianChart_DataClick(object sender, ChartPoint chartPoint)
        {
            if (chartPoint.Instance is not GraficoItem item)
                return;

            AbreRelatorioCidades(item.Periodo, item.Entidades.Select(cidade => (cidade.ID, cidade.Nome)), new eTipoAtividade[] { eTipoAtividade.Novo });
        }

        /// <summary>
        /// Same drill-down as the openings chart, but it opens inactive (lost) customers for the
        /// clicked point.
        /// </summary>
        private void CartesianChartPerdidos_DataClick(object sender, ChartPoint chartPoint)
        {
            if (chartPoint.Instance is not GraficoItem item)
                return;

            AbreRelatorioCidades(item.Periodo, item.Entidades.Select(cidade => (cidade.ID, cidade.Nome)), new eTipoAtividade[] { eTipoAtividade.Inativo });
        }

        /// <summary>
        /// Same drill-down as the openings chart, but it opens recovered customers for the clicked
        /// point.
        /// </summary>
        private void CartesianChartRecuperados_DataClick(object sender, ChartPoint chartPoint)
        {
            if (chartPoint.Instance is not GraficoItem item)
                return;

            AbreRelatorioCidades(item.Periodo, item.Entidades.Select(cidade => (cidade.ID, cidade.Nome)), new eTipoAtividade[] { eTipoAtividade.Recuperado });
        }

        /// <summary>
        /// Uses the view model's list of cities with openings in the period, but the globally
        /// selected period rather than a chart point's. The list is enumerated at ToList, when the
        /// button is clicked, so it reflects the view model's state at that moment. An empty list
        /// removes the city restriction entirely.
        /// </summary>
        private void CidadesAbertosPeriodo_Click(object sender, RoutedEventArgs e)
        {
            IEnumerable<VirtualDatabase.DataModel.Cidade> cidades = _vm.CidadesAbertasPeriodo;

            // Repeats the filter swap done in AbreRelatorioCidades: existing city filters are
            // replaced by the listed cities, and filters of other types are kept.
            IEnumerable<Filtro> filtrosLaterais = _virtualDatabase.Filtros.Where(filtro => filtro.Tipo != Cyreren.Services.Model.eTipo.Cidade);
            IEnumerable<Filtro> filtrosCidade = cidades.Select(cidade => new Filtro(Cyreren.Services.Model.eTipo.Cidade, cidade.ID, cidade.Nome));

            ConfiguracoesHistoricoAtividade configuracoes = new ConfiguracoesHistoricoAtividade(new eTipoAtividade[] { eTipoAtividade.Novo }, eVisualizacaoHistoricoAtividade.Cidade);
            PaginaView paginaView = new PaginaView(eModulo.RelatorioAtividadeHistorico, configuracoes, filtrosLaterais.Union(filtrosCidade).ToList(), _virtualDatabase.GetPeriodoSelecionado());
            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Same flow as the openings-in-period button, but it takes the view model's lost-city list
        /// and requests inactive customers.
        /// </summary>
        private void CidadesPerdidosPeriodo_Click(object sender, RoutedEventArgs e)
        {
            IEnumerable<VirtualDatabase.DataModel.Cidade> cidades = _vm.CidadesPerdidasPeriodo;

            IEnumerable<Filtro> filtrosLaterais = _virtualDatabase.Filtros.Where(filtro => filtro.Tipo != Cyreren.Services.Model.eTipo.Cidade);
            IEnumerable<Filtro> filtrosCidade = cidades.Select(cidade => new Filtro(Cyreren.Services.Model.eTipo.Cidade, cidade.ID, cidade.Nome));

            ConfiguracoesHistoricoAtividade configuracoes = new ConfiguracoesHistoricoAtividade(new eTipoAtividade[] { eTipoAtividade.Inativo }, eVisualizacaoHistoricoAtividade.Cidade);
            PaginaView paginaView = new PaginaView(eModulo.RelatorioAtividadeHistorico, configuracoes, filtrosLaterais.Union(filtrosCidade).ToList(), _virtualDatabase.GetPeriodoSelecionado());
            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Same flow as the openings-in-period button, but it takes the view model's recovered-city
        /// list and requests recovered customers.
        /// </summary>
        private void CidadesRecuperadosNoPeriodo_Click(object sender, RoutedEventArgs e)
        {
            IEnumerable<VirtualDatabase.DataModel.Cidade> cidades = _vm.CidadesRecuperadasPeriodo;

            IEnumerable<Filtro> filtrosLaterais = _virtualDatabase.Filtros.Where(filtro => filtro.Tipo != Cyreren.Services.Model.eTipo.Cidade);
            IEnumerable<Filtro> filtrosCidade = cidades.Select(cidade => new Filtro(Cyreren.Services.Model.eTipo.Cidade, cidade.ID, cidade.Nome));

            ConfiguracoesHistoricoAtividade configuracoes = new ConfiguracoesHistoricoAtividade(new eTipoAtividade[] { eTipoAtividade.Recuperado }, eVisualizacaoHistoricoAtividade.Cidade);
            PaginaView paginaView = new PaginaView(eModulo.RelatorioAtividadeHistorico, configuracoes, filtrosLaterais.Union(filtrosCidade).ToList(), _virtualDatabase.GetPeriodoSelecionado());
            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
        }

        /// <summary>
        /// Balance-chart points are GraficoSaldoItem, not GraficoItem, so the check differs from
        /// the other charts. An empty city list is passed on purpose, so every sidebar city filter
        /// is removed and the report covers openings, losses and recoveries across all cities for
        /// the clicked period.
        /// </summary>
        private void CartesianChartSaldo_DataClick(object sender, ChartPoint chartPoint)
        {
            if (chartPoint.Instance is not GraficoSaldoItem item)
                return;

            AbreRelatorioCidades(item.Periodo, new List<(int ID, string Nome)>(), new eTipoAtividade[] { eTipoAtividade.Recuperado, eTipoAtividade.Novo, eTipoAtividade.Inativo });
        }
    }
}
