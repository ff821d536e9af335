/*
 * Shows an activity dashboard over a virtual sales database. It builds a client or city
 * visualization based on a radio button, hands it to the view model as its Dashboard, and asks the
 * view model to refresh. Loading builds the first visualization, and later radio changes rebuild
 * it. The map and report buttons open new tabs through the AdicionarAba event, passing the
 * database's current filters and selected period. Refreshes from the configuration panel are
 * skipped when there are no sales.
 */
using System;
using ValraRen.Model;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Storages;
using ValraRen.Views.Modulos.AberturasEPerdas.Dashboard.Visualizacoes;
using ValraRen.Views.Modulos.AberturasEPerdas.Dashboard.Visualizacoes.Cidade;
using ValraRen.Views.Modulos.AberturasEPerdas.Dashboard.Visualizacoes.Cliente;
using ValraRen.Views.Pagina;
using Cyreren.Services.Model;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Serilog;
using ValraRen.VirtualDatabase.Model;

namespace ValraRen.Views.Modulos.AberturasEPerdas.Dashboard
{
    public partial class DashboardAtividade : UserControl, IModulo, IDisposable
    {
        private readonly DashboardAtividadeViewModel _vm;
        private readonly Database _virtualDatabase;
        private readonly Usuario _usuario;
        private IVisualizacaoAtividade _visualizacaoAtividade;
        private bool _telaCheia;
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosRapidosAlterados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;
        public event EventHandler<NavegarModuloEventArgs> NavegarParaModulo;
        public string Nome => "Visão Geral da Atividade";
        public eModulo TipoModulo => eModulo.DashboardAtividade;
        public ImageSource Icone => (ImageSource)FindResource("IconeMenuDashboardAtividade");
        public bool PermiteFiltros => true;
        public bool TelaCheia
        {
            get { return _telaCheia; }
            // Also copies the value to the view model so bindings on it follow the module's
            // full-screen state.
            set
            {
                _telaCheia = value;
                if (_vm != null) _vm.TelaCheia = value;
            }
        }

        public bool EstaProcessando { get; set; }
        public bool PermiteData => true;
        public bool TelaGrande { get; set; }
        public double LarguraMinimaTelaGrande { get; set; } = 800;

        /// <summary>
        /// A missing database counts as having results; otherwise this is true once at least one
        /// sale exists.
        /// </summary>
        public bool PossuiResultado => _virtualDatabase == null || _virtualDatabase.Vendas.Any();

        public DashboardAtividade(Database virtualDatabase)
        {
            // The view model is created and set as DataContext before InitializeComponent, so XAML
            // bindings resolve against it from the start.
            _vm = new DashboardAtividadeViewModel();
            DataContext = _vm;
            InitializeComponent();
            _virtualDatabase = virtualDatabase;
            _usuario = SessionSettings.Usuario;
        }

        public Task<ContextMenu> MenuCompartilharAsync()
        {
            return null;
        }

        private async void Dashboard_Loaded(object sender, RoutedEventArgs e)
        {
            // This handler is async void, so failures are caught here and recorded in the log and
            // telemetry instead of escaping to the dispatcher.
            try
            {
                AdicionaVisualizacao();
                await _vm.AtualizarDashboard();
                Log.Information(Nome);
            }
            catch (Exception exception)
            {
                Log.Error(exception, @"Erro ao carregar módulo {Titulo}", Nome);
                TelemetriaStorage.RegistrarErro($"Erro ao carregar módulo {Nome}");
            }
        }

        private void AdicionaVisualizacao()
        {
            _visualizacaoAtividade = GetVisualizacao();
            // Re-raises the visualization's tab requests through this module's own AdicionarAba
            // event, keeping the visualization as sender.
            _visualizacaoAtividade.AdicionarAba += (s, ev) => AdicionarAba(s, ev);
            _vm.Dashboard = (UserControl)_visualizacaoAtividade;
            return;
            IVisualizacaoAtividade GetVisualizacao()
            {
                // IsChecked is a nullable bool. Checked selects the client view, and anything else
                // selects the city view.
                return RadioCliente.IsChecked.Value
                    ? new DashboardAtividadeCliente(_virtualDatabase)
                    : new DashboardAtividadeCidade(_virtualDatabase);
            }
        }

        public async Task Atualiza()
        {
            // Skips the view model refresh when the database holds no sales.
            if (SemResultados())
                return;
            await _vm.AtualizarDashboard();
        }

        private bool SemResultados() => !_virtualDatabase.Vendas.Any();

        private void Mapa_BotaoClicado(object sender, EventArgs e)
        {
            // Filters are copied into a new list so the page gets the selection as it stands now,
            // together with the current period.
            var pagina = new PaginaView(eModulo.MapaAtividade, null, _virtualDatabase.Filtros.ToList(), _virtualDatabase.GetPeriodoSelecionado());
            AdicionarAba(this, new AdicionarAbaEventArgs(pagina));
        }

        private void Relatorio_BotaoClicado(object sender, EventArgs e)
        {
            var pagina = new PaginaView(eModulo.RelatorioAtividadeComposicaoCarteira, null, _virtualDatabase.Filtros.ToList(), _virtualDatabase.GetPeriodoSelecionado());
            AdicionarAba(this, new AdicionarAbaEventArgs(pagina));
        }

        private async void RadioButton_Checked(object sender, RoutedEventArgs e)
        {
            // Ignores Checked events raised before Loaded has built the first visualization, such
            // as during initialization.
            if (_visualizacaoAtividade == null)
                return;

            AdicionaVisualizacao();
            await _vm.AtualizarDashboard();
        }

        private async void PainelConfigurarAtividade_ParametrosAtualizados(object sender, EventArgs e)
        {
            await Atualiza();
        }

        private void PainelConfigurarAtividade_BotaoFecharClicado(object sender, EventArgs e)
        {
            // Closing only hides the panel through the view model flag.
            _vm.PainelConfiguracoesVisivel = false;
        }

        public void Dispose()
        {
        }
    }
}
