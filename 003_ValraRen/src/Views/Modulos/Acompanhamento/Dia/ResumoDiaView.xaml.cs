/*
 * A WPF user control that shows a one-day sales summary, backed by a view model built from the
 * shared database and set as its DataContext. When the control loads, it asks the view model to
 * load its data, and Atualiza asks it to refresh. Click handlers build a PaginaView for a report,
 * dashboard, client or order page from the database's current filters and the view model's
 * selected date, then raise AdicionarAba so the host opens it in a new tab. Events from child
 * controls are passed up unchanged through the same AdicionarAba event. Scrolling controls the top
 * border and a single lazy load of the map.
 */
using LiveChartsCore;
using LiveChartsCore.Measure;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Painting;
using LiveChartsCore.SkiaSharpView.Painting.Effects;
using LiveChartsCore.SkiaSharpView.WPF;
using Cyreren.Helpers.Datas;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using Cliente = ValraRen.VirtualDatabase.DataModel.Cliente;
using Representante = ValraRen.VirtualDatabase.DataModel.Representante;
using ValraRen.Storages;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas;
using ValraRen.Views.Modulos.Clientes.Atividade;
using ValraRen.Views.Modulos.Vendas.Pedidos;
using ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs;
using ValraRen.Views.Pagina;
using ValraRen.VirtualDatabase.DataModel;
using SkiaSharp;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using System.Web;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using Views.Modulos.Clientes.Clientes;

namespace ValraRen.Views.Modulos.Acompanhamento.Dia
{
    public partial class ResumoDiaView : UserControl, IModulo
    {
        /// <summary>
        /// Holds the day's data and the selected date, which is nullable; every navigation handler
        /// that needs a period returns early while it has no value.
        /// </summary>
        private readonly ResumoDiaVM _vm;
        /// <summary>
        /// Kept so the navigation handlers can copy the database's current Filtros and read
        /// PeriodoPermitido.
        /// </summary>
        private readonly Database _virtualDatabase;

        /// <summary>
        /// DataContext is set before InitializeComponent, so XAML bindings resolve against the view
        /// model from the start. Any exception is logged and not rethrown. The initializer reads
        /// the current TelaGrande value, which is false here because the backing field is unset;
        /// later changes reach the view model through the setter.
        /// </summary>
        public ResumoDiaView(Database virtualDatabase)
        {
            try
            {
                ArgumentNullException.ThrowIfNull(virtualDatabase, nameof(virtualDatabase));

                _vm = new ResumoDiaVM(virtualDatabase)
                {
                    TelaGrande = TelaGrande,
                    Usuario = SessionSettings.Usuario,
                    Token = SessionSettings.Token
                };

                // Passes view-model tab requests up through this control's own AdicionarAba,
                // keeping the original sender.
                _vm.AdicionarAba += (sender, e) => AdicionarAba?.Invoke(sender, e);

                DataContext = _vm;
                _virtualDatabase = virtualDatabase;

                InitializeComponent();
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Resumo do dia]: Erro ao iniciar");
            }
        }

        /// <summary>
        /// async void Loaded handler. Inicia already catches LoadData failures, so this catch and
        /// its message box only see exceptions that escape Inicia or come from the telemetry call.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            Serilog.Log.Information("[Resumo do Dia]: Iniciando");

            try
            {
                await Inicia();
                TelemetriaStorage.RegistrarEvento("Resumo de Vendas - Dia");

                Serilog.Log.Information("[Resumo do Dia]: Carregado com sucesso");
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Resumo do Dia]: Erro");
                MessageBox.Show("Houve um problema ao carregar o Resumo do Dia.\n\nSe o problema persistir, tente reinstalar o Cyreren.", "Erro");
            }
            finally
            {
                Serilog.Log.Information("[Resumo do Dia]: Finalizado");
            }
        }

        /// <summary>
        /// Loads the view model's data. A failure is logged with the module name and recorded in
        /// telemetry, but not rethrown, so callers always see the task finish normally.
        /// </summary>
        public async Task Inicia()
        {
            Serilog.Log.Information("[Carrega módulo]: Iniciando");

            try
            {
                await _vm.LoadData();
                Serilog.Log.Information("[Carrega módulo]: Carregado com sucesso");
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "Erro ao carregar módulo {Titulo}", Nome);
                TelemetriaStorage.RegistrarErro("Erro ao carregar módulo " + Nome);
            }
        }

        /// <summary>
        /// Refreshes the view model's data. Errors are only logged and never reach the caller.
        /// </summary>
        public async Task Atualiza()
        {
            Serilog.Log.Information("[Atualiza valores]: Iniciando");

            try
            {
                await _vm.AtualizaData();
                Serilog.Log.Information("[Atualiza valores]: Atualizados");
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Atualiza valores]: Erro", Nome);
            }
        }

        /// <summary>
        /// Opens the orders sales report for a one-day period whose start and end are both the
        /// selected date.
        /// </summary>
        private void BotaoTodosOsPedidosDoDia_Click(object sender, RoutedEventArgs e)
        {
            if (!_vm.Data.HasValue) return;

            Periodo periodo = new(_vm.Data.Value, _vm.Data.Value);
            ConfiguracoesRelatorioVendas configuracoesRelatorioVendas = new(eTipoSelecao.Pedido);
            PaginaView paginaTodosOsPedidosDoDia = new(eModulo.RelatorioVendas, configuracoesRelatorioVendas, _virtualDatabase.Filtros.ToList(), periodo);

            AdicionarAba(this, new AdicionarAbaEventArgs(paginaTodosOsPedidosDoDia));
        }

        /// <summary>
        /// The factory element for the clicked indicator decides the target. If it allows data
        /// filtering, the sales report opens; otherwise the sales dashboard opens. Either way the
        /// selection type, a copy of the current filters and a one-day period on the selected date
        /// are passed.
        /// </summary>
        private void AbreModuloIndicador(eTipoSelecao tipoSelecao)
        {
            if (!_vm.Data.HasValue) return;

            bool permiteFiltro = ElementoFactory.GetElemento(tipoSelecao, _virtualDatabase).PermiteFiltroDados;

            if (permiteFiltro)
            {
                ConfiguracoesRelatorioVendas configuracoesRelatorioVendas = new(tipoSelecao);
                PaginaView paginaTodosOsPedidosDoDia = new(eModulo.RelatorioVendas, configuracoesRelatorioVendas, _virtualDatabase.Filtros.ToList(), new Periodo(_vm.Data.Value, _vm.Data.Value));

                AdicionarAba(this, new AdicionarAbaEventArgs(paginaTodosOsPedidosDoDia));
            }
            else
            {
                ConfiguracoesDashboardVendas configuracoesDashboard = new(tipoSelecao);
                PaginaView paginaTodosOsPedidoDoDiaDashboard = new(eModulo.DashboardVendas, configuracoesDashboard, _virtualDatabase.Filtros.ToList(), new Periodo(_vm.Data.Value, _vm.Data.Value));
                AdicionarAba(this, new AdicionarAbaEventArgs(paginaTodosOsPedidoDoDiaDashboard));
            }
        }

        /// <summary>
        /// Events the host subscribes to. This file raises NavegarParaModulo and AdicionarAba;
        /// AdicionarAba is called directly in the click handlers without a null check.
        /// </summary>
        public event EventHandler<NavegarModuloEventArgs>? NavegarParaModulo;
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosRapidosAlterados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs>? DataSelecionada;
        public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;
        public event PropertyChangedEventHandler? PropertyChanged;

        #region Interface

        /// <summary>
        /// IModulo members. The module reports that it accepts filters but not a host-supplied
        /// date, and that it always has a result.
        /// </summary>
        public eModulo TipoModulo => eModulo.ResumoVendasDia;
        public string Nome => "Resumo do Dia";
        public ImageSource Icone => (ImageSource)FindResource("IconeMenuDia");
        public bool PermiteFiltros => true;
        public bool PermiteData => false;

        private bool _estaProcessando;
        /// <summary>
        /// PropertyChanged is raised only when the value actually changes.
        /// </summary>
        public bool EstaProcessando
        {
            get => _estaProcessando;
            set
            {
                if (_estaProcessando == value) return;
                _estaProcessando = value;
                OnPropertyChanged(nameof(EstaProcessando));
            }
        }

        //Telas fullscreen
        private bool _telaGrande;
        /// <summary>
        /// A change is copied to the view model first, and only then is PropertyChanged raised.
        /// </summary>
        public bool TelaGrande
        {
            get => _telaGrande;
            set
            {
                if (_telaGrande == value) return;
                _telaGrande = value;
                OnTelaGrandeChanged();
                OnPropertyChanged(nameof(TelaGrande));
            }
        }
        /// <summary>
        /// The null guard covers a setter call made while _vm is unassigned, for example after the
        /// constructor's catch ran before the view model was stored.
        /// </summary>
        public void OnTelaGrandeChanged()
        {
            if (_vm == null) return;
            _vm.TelaGrande = TelaGrande;
        }

        public bool PossuiResultado => true;
        /// <summary>
        /// There is nothing to release, so the interface method is empty.
        /// </summary>
        public void Dispose() { }

        //Layout Responsivo
        private double _larguraMinimaTelaGrande = 1000;
        /// <summary>
        /// Defaults to 1000 and raises PropertyChanged only when the value changes.
        /// </summary>
        public double LarguraMinimaTelaGrande
        {
            get => _larguraMinimaTelaGrande;
            set
            {
                if (_larguraMinimaTelaGrande == value) return;
                _larguraMinimaTelaGrande = value;
                OnPropertyChanged(nameof(LarguraMinimaTelaGrande));
            }
        }

        protected void OnPropertyChanged(string propertyName)
            => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        #endregion

        #region Links

        /// <summary>
        /// UseShellExecute is set to true so the shell opens the address in the default browser;
        /// Process.Start cannot launch a URL directly without it on .NET Core and later.
        /// </summary>
        private void AjudaSemVendasRecentes_Click(object sender, RoutedEventArgs e)
        {
            var sInfo = new ProcessStartInfo("https://www.ajuda-vendas.example/ajuda/nao-visualizo-as-vendas-mais-recentes/")
            {
                UseShellExecute = true
            };

            Process.Start(sInfo);
        }

        /// <summary>
        /// The clicked button's Tag must hold a Cliente; any other sender or tag is silently
        /// ignored. The client's ID becomes the configuration for a Clientes page that uses the
        /// current filters.
        /// </summary>
        private void BotaoClienteNovo_Click(object sender, RoutedEventArgs e)
        {
            if (sender is not Button btn || btn.Tag is not Cliente cliente) return;


            var filtros = _virtualDatabase.Filtros.ToList();
            ConfiguracoesRepresentanteView configuracoesRepresentantes = new(cliente.ID);
            PaginaView paginaClienteNovo = new(eModulo.Clientes, configuracoesRepresentantes, filtros);
            AdicionarAba(this, new AdicionarAbaEventArgs(paginaClienteNovo));
        }

        /// <summary>
        /// Unchecks the calendar toggle once a date is picked.
        /// </summary>
        private void DatePicker_SelectedDateChanged(object sender, SelectionChangedEventArgs e)
        {
            BotaoCalendario.IsChecked = false;
        }

        /// <summary>
        /// Asks the host to switch to the weekly summary module rather than opening a new tab.
        /// </summary>
        private void ResumoSemana_Click(object sender, RoutedEventArgs e)
            => NavegarParaModulo?.Invoke(this, new NavegarModuloEventArgs(eModulo.ResumoVendasSemana));

        /// <summary>
        /// Existing Pedido filters are dropped so that the page opened for the clicked order ID is
        /// not restricted by other order filters.
        /// </summary>
        private void MaioresPedidosControl_PedidoSelecionado(object? sender, Controls.MaioresPedidos.PedidoClicadoEventArgs e)
        {
            var filtrosAtuais = _virtualDatabase.Filtros
                                                .Where(x => x.Tipo != Cyreren.Services.Model.eTipo.Pedido)
                                                .ToList();

            ConfiguracoesPedidosView configsPedidos = new(e.ID);
            PaginaView pedidoPagina = new(eModulo.Pedidos, configsPedidos, filtrosAtuais);
            AdicionarAba(this, new AdicionarAbaEventArgs(pedidoPagina));
        }

        /// <summary>
        /// Replaces the client filters with one filter per new client and keeps every non-client
        /// filter. Example: with 2 new clients and current filters of one client and one
        /// representative, the result has 3 filters, the 2 new clients plus the representative. The
        /// period runs from the start of the allowed period to the selected date.
        /// </summary>
        private void RelatorioClientesAbetosDia_Click(object sender, RoutedEventArgs e)
        {
            if (!_vm.Data.HasValue) return;

            var filtrosCliente = _vm.ClientesNovos.Select(c => new Cyreren.Services.Model.Filtro(Cyreren.Services.Model.eTipo.Cliente, c.ID, c.Nome)).ToList();
            filtrosCliente.AddRange(_virtualDatabase.Filtros.Where(filtro => filtro.Tipo != Cyreren.Services.Model.eTipo.Cliente));

            ConfiguracoesRelatorioComposicaoCarteira config = new(eTipoRelatorio.Cliente);
            PaginaView pagina = new(eModulo.RelatorioAtividadeComposicaoCarteira, config, filtrosCliente, new Periodo(_virtualDatabase.PeriodoPermitido.Inicial, _vm.Data!.Value));

            AdicionarAba(this, new AdicionarAbaEventArgs(pagina));
        }
        #endregion

        #region Banner

        private void BannerSolicitar_Click(object sender, RoutedEventArgs e)
        {
            var formSolicitarOrcamento = new frmSolicitarOrcamento();
            formSolicitarOrcamento.ShowDialog(Application.Current.MainWindow);
        }

        #endregion

        #region Indicadores

        private void IndicadoresControl_IndicadorClicado(object? sender, global::Controls.Indicadores.IndicadorClicadoEventArgs e)
            => AbreModuloIndicador(e.IndicadorSelecionado);

        #endregion

        #region Gráficos

        /// <summary>
        /// Builds the same client filter list and period as RelatorioClientesAbetosDia_Click,
        /// opening the portfolio-composition report for the new clients.
        /// </summary>
        private void GraficoClientesNovos_Click(object sender, RoutedEventArgs e)
        {
            if (!_vm.Data.HasValue) return;

            var filtrosCliente = _vm.ClientesNovos.Select(c => new Cyreren.Services.Model.Filtro(Cyreren.Services.Model.eTipo.Cliente, c.ID, c.Nome)).ToList();
            filtrosCliente.AddRange(_virtualDatabase.Filtros.Where(filtro => filtro.Tipo != Cyreren.Services.Model.eTipo.Cliente));

            ConfiguracoesRelatorioComposicaoCarteira config = new(eTipoRelatorio.Cliente);
            PaginaView pagina = new(eModulo.RelatorioAtividadeComposicaoCarteira, config, filtrosCliente, new Periodo(_virtualDatabase.PeriodoPermitido.Inicial, _vm.Data!.Value));

            AdicionarAba(this, new AdicionarAbaEventArgs(pagina));
        }

        /// <summary>
        /// Same construction as the new-clients chart, but the client filters come from
        /// GraficoClientesJaCompraram instead of ClientesNovos.
        /// </summary>
        private void GraficoClientesJaCompraram_Click(object sender, RoutedEventArgs e)
        {
            if (!_vm.Data.HasValue) return;

            var filtrosCliente = _vm.GraficoClientesJaCompraram.Select(c => new Cyreren.Services.Model.Filtro(Cyreren.Services.Model.eTipo.Cliente, c.ID, c.Nome)).ToList();
            filtrosCliente.AddRange(_virtualDatabase.Filtros.Where(filtro => filtro.Tipo != Cyreren.Services.Model.eTipo.Cliente));

            ConfiguracoesRelatorioComposicaoCarteira config = new(eTipoRelatorio.Cliente);
            PaginaView pagina = new(eModulo.RelatorioAtividadeComposicaoCarteira, config, filtrosCliente, new Periodo(_virtualDatabase.PeriodoPermitido.Inicial, _vm.Data!.Value));

            AdicionarAba(this, new AdicionarAbaEventArgs(pagina));
        }

        #endregion

        #region Aviso celular

        /// <summary>
        /// Hides the banner and saves the executing assembly's major version in the preferences,
        /// using 1 when the assembly has no version.
        /// </summary>
        private void FecharAvisoCelular_Click(object sender, MouseButtonEventArgs e)
        {
            _vm.AvisoCelularVisivel = false;

            var preferencias = Services.Preferencias.GetPreferencias();
            var assembly = Assembly.GetExecutingAssembly();

            preferencias.BannerAviso_Versao_Oculta = assembly.GetName().Version?.Major ?? 1;

            preferencias.Salvar();
        }
        #endregion

        #region Scrollviewer
        /// <summary>
        /// Runs on every scroll change and updates both the border and the map state.
        /// </summary>
        private void ScrollViewer_ScrollChanged(object sender, ScrollChangedEventArgs e)
        {
            void VisibilidadeDaBordaSuperior()
            {
                // The border shows once the vertical offset passes 10: an offset of 12 sets it to
                // true, and 8 sets it back to false.
                _vm.BordaSuperiorVisivel = e.VerticalOffset > 10;
            }

            // The map loads at most once. After MapaVisivel becomes true, later scrolls return
            // immediately. Nothing happens until the view model reports TelaCarregada and
            // MapaControl is within the scroll viewport.
            void VisibilidadeDoMapa()
            {
                if (_vm.MapaVisivel) return;
                if (!_vm.TelaCarregada) return;

                bool mapaVisivel = ScrollControl.IsControlVisible(MapaControl);

                if (mapaVisivel)
                {
                    _vm.MapaVisivel = true;
                    _vm.LoadMapa();
                }
            }

            VisibilidadeDaBordaSuperior();
            VisibilidadeDoMapa();
        }
        #endregion

        /// <summary>
        /// Child-control tab requests are passed to the host unchanged, with the child as sender.
        /// </summary>
        private void ValorControl_AdicionarAba(object sender, AdicionarAbaEventArgs e) => AdicionarAba?.Invoke(sender, e);
        private void Novidades_AdicionarAba(object? sender, AdicionarAbaEventArgs e) => AdicionarAba?.Invoke(sender, e);
        private void PrincipaisIndicadores_AdicionarAba(object? sender, AdicionarAbaEventArgs e) => AdicionarAba?.Invoke(sender, e);
        /// <summary>
        /// The main-indicators control is handled the same way as the indicators control, through
        /// AbreModuloIndicador.
        /// </summary>
        private void PrincipaisIndicadoresControl_IndicadorClicado(object? sender, global::Controls.Indicadores.IndicadorClicadoEventArgs e) => AbreModuloIndicador(e.IndicadorSelecionado);

        private void Metas_AdicionarAba(object? sender, AdicionarAbaEventArgs e) => AdicionarAba?.Invoke(sender, e);
        private void MaioresProdutos_AdicionarAba(object? sender, AdicionarAbaEventArgs e) => AdicionarAba?.Invoke(sender, e);
        private void MapaVendas_AdicionarAba(object? sender, AdicionarAbaEventArgs e) => AdicionarAba?.Invoke(sender, e);
    }
}
