/*
 * Hosts an activity map in a WebView2 control that shows either clients or cities, chosen by two
 * radio buttons. On load it reads the user's preferences, checks the radio button for the saved
 * map type, then navigates the browser to a URL built by the client or city URL service. It
 * listens to the application's menu-visible and menu-pinned events to decide whether the map may
 * show, and Dispose must run to remove those handlers. On unload the current map type is written
 * back to the preferences. Sharing computes activity for the selected date and period and opens
 * the publishing dialog.
 */
#region

using System;
using PropertyChanged;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Services.MapasOnline;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Microsoft.Web.WebView2.Core;
using ValraRen.Views.Modulos.Clientes.Atividade;
using Cyreren.Helpers.Extensions;

#endregion

namespace ValraRen.Views.Modulos.Mapas.Atividade;

public partial class MapaAtividade : UserControl, IModulo, IDisposable, INotifyPropertyChanged
{
    #region Propriedades
    private readonly Database _virtualDatabase;

    private ValraRen.Model.IMapa _mapaAtual;
    private IPreferencias _preferencias;

    /// <summary>
    /// The PropertyChanged attribute makes every change to DataFinal also raise a notification for
    /// AlertaVendasAntigas, which is computed from it.
    /// </summary>
    [AlsoNotifyFor(nameof(AlertaVendasAntigas))]
    public DateOnly DataFinal { get; set; }

    public bool AlertaVendasAntigas => IsOldDatetime(DataFinal);
    public bool PermiteCompartilhar { get; set; }
    public string RadioGroupName { get; set; }
    public UserControl ControleModulo { get; set; }
    public bool PainelConfiguracoesVisivel { get; set; }
    /// <summary>
    /// Since PossuiResultado is always true here, the map shows when nothing is processing and the
    /// menu is either pinned or hidden; a visible, unpinned menu hides it.
    /// </summary>
    public bool MapaVisivel => !EstaProcessando && PossuiResultado && (MenuEstaFixado || !MenuEstaVisivel);

    public bool MenuEstaVisivel { get; private set; }

    public bool MenuEstaFixado { get; private set; }

    public event PropertyChangedEventHandler PropertyChanged;
    #endregion

    #region Constructor
    public MapaAtividade(
        Database virtualDatabase,
        bool permiteExportar)
    {
        // A new GUID string gives each instance its own group name.
        RadioGroupName = Guid.NewGuid().ToString();

        InitializeComponent();

        _virtualDatabase = virtualDatabase;
        PermiteCompartilhar = permiteExportar;

        var appMenu = Application.Current as App;

        // The App holds these handlers and keeps this control reachable until Dispose removes
        // them.
        appMenu!.MenuVisivelChanged += App_MenuVisivelChanged;
        MenuEstaVisivel = appMenu.MenuVisivel;

        appMenu.MenuFixadoChanged += App_MenuFixadoChanged;
        MenuEstaFixado = appMenu.MenuFixado;
    }

    private void App_MenuFixadoChanged(object sender, MenuFixadoAlteradoEventArgs e)
    {
        MenuEstaFixado = e.MenuFixado;
    }

    private void App_MenuVisivelChanged(object sender, MenuVisivelAlteradoEventArgs e)
    {
        MenuEstaVisivel = e.MenuVisivel;
    }

    /// <summary>
    /// Only the date and its stale-data alert are refreshed here; the map is not reloaded.
    /// </summary>
    private void PeriodoSelecionado_PeriodoAlterado(object sender, EventArgs e)
    {
        DataFinal = _virtualDatabase.DataFinalSelecionada;
    }

    /// <summary>
    /// Preferences must load before CarregaTipoMapaInicial, which reads them. The handler is async
    /// void, so any error is logged and sent to telemetry here, and the usage event is recorded in
    /// finally even when loading fails.
    /// </summary>
    private async void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
        try
        {
            IniciaPreferencias();

            CarregaTipoMapaInicial();

            await CarregaMapaAsync();

            DataFinal = _virtualDatabase.DataFinalSelecionada;

            Serilog.Log.Information(Nome);
        }
        catch (Exception ex)
        {
            Serilog.Log.Error(ex, "Erro ao carregar módulo {Titulo}", Nome);
            TelemetriaStorage.RegistrarErro($"Erro ao carregar módulo {Nome}");
        }
        finally
        {
            TelemetriaStorage.RegistrarEvento("Mapa de atividade");
        }
    }

    private async Task CarregaMapaAsync()
    {
        // The checked radio button picks the source: the client URL service when clients are
        // checked, otherwise the city service.
        var urlMapa = VisualizarClientes.IsChecked.Value
            ? await MapaAtividadeClienteUrlServices.GetUrlMapaAtividadeCliente(_virtualDatabase) 
            : await MapaAtividadeCidadeUrlServices.GetUrlMapaAtividade(_virtualDatabase);

        var environment = await WebView2EnviromentStorage.GetEnvironmentAsync();
        // CoreWebView2 is usable only after this awaited initialization, which uses the
        // environment from WebView2EnviromentStorage.
        await MapaWebView.EnsureCoreWebView2Async(environment);
        MapaWebView.CoreWebView2.Settings.IsStatusBarEnabled = false;
        MapaWebView.CoreWebView2.Navigate(urlMapa.ToString());
    }

    private void IniciaPreferencias()
    {
        _preferencias = Preferencias.GetPreferencias();
    }

    private void CarregaTipoMapaInicial()
    {
        // Only Cliente selects the client view; any other saved value falls back to cities.
        if (_preferencias.Atividade_Mapa_Tipo == eElementoAtividade.Cliente)
        {
            VisualizarClientes.IsChecked = true;
        }
        else
        {
            VisualizarCidades.IsChecked = true;
        }
    }

    private async void VisualizarClientes_Checked(object sender, RoutedEventArgs e)
    {
        await CarregaMapaAsync();
        
        // The event is raised with empty arguments after the map reloads, and the null check
        // allows no subscribers.
        FiltrosRapidosAlterados?.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs());
    }

    private async void VisualizarCidades_Checked(object sender, RoutedEventArgs e)
    {
        await CarregaMapaAsync();
        
        FiltrosRapidosAlterados?.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs());
    }
    #endregion

    #region IModulo Members

    public string Nome => "Mapa de Atividade";
    public eModulo TipoModulo => eModulo.MapaAtividade;
    public ImageSource Icone => (ImageSource)FindResource("IconeMapaAtividade");
    public bool PermiteFiltros => true;

    public bool TelaCheia { get; set; }

    public event EventHandler<NavegarModuloEventArgs> NavegarParaModulo;
    public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosRapidosAlterados;
    public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;

    public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;

    /// <summary>
    /// The date is refreshed before the map reloads, so the alert reflects the current selection.
    /// </summary>
    public async Task Atualiza()
    {
        DataFinal = _virtualDatabase.DataFinalSelecionada;
        await CarregaMapaAsync();
    }

    public bool EstaProcessando { get; set; }

    #endregion

    #region IFiltrosRapidos Members

    public bool PermiteData => true;

    #endregion

    #region ITelaGrande Members

    public bool TelaGrande { get; set; }

    public double LarguraMinimaTelaGrande { get; set; } = 800;

    #endregion

    #region IPossuiResultado Members

    public bool PossuiResultado => true;

    #endregion

    #region Controls Events

    private void Relatorio_BotaoClicado(object sender, EventArgs e)
    {
        // The report type follows the map: Cidade when cities are checked, Cliente otherwise.
        var config = new ConfiguracoesRelatorioComposicaoCarteira((VisualizarCidades.IsChecked.Value ? eTipoRelatorio.Cidade : eTipoRelatorio.Cliente));
        NavegarParaModulo(this, new NavegarModuloEventArgs(eModulo.RelatorioAtividadeComposicaoCarteira, config));
    }

    private void Dashboard_BotaoClicado(object sender, EventArgs e)
    {
        NavegarParaModulo(this, new NavegarModuloEventArgs(eModulo.DashboardAtividade, null));
    }

    /// <summary>
    /// MinValue counts as no date and never raises the alert. The cutoff is yesterday: with today
    /// as day D, a final date of D-2 is old, while D-1 or D is not.
    /// </summary>
    private bool IsOldDatetime(DateOnly dateTime)
    {
        if (dateTime == DateOnly.MinValue)
            return false;

        var dataPermitida = DateTime.Today.AddDays(-1).ToDateOnly();
        return dateTime < dataPermitida;
    }

    /// <summary>
    /// Stores Cliente when clients are checked and Cidade otherwise, into the same preferences
    /// object that CarregaTipoMapaInicial reads at load.
    /// </summary>
    private void UserControl_Unloaded(object sender, RoutedEventArgs e)
    {
        // Save the state
        _preferencias.Atividade_Mapa_Tipo = VisualizarClientes.IsChecked.Value ? eElementoAtividade.Cliente  : eElementoAtividade.Cidade;
    }

    private async void PainelConfigurarAtividade_ParametrosAtualizados(object sender, EventArgs e)
    {
        await CarregaMapaAsync();
    }

    private void PainelConfigurarAtividade_BotaoFecharClicado(object sender, EventArgs e)
    {
        PainelConfiguracoesVisivel = false;
    }

    #region Compartilhar
    private async void Compartilhar_Click(object sender, RoutedEventArgs e)
    {
        // Demo sessions stop here with a warning, before the license is fetched.
        if (SessionSettings.EhDemonstracao)
        {
            MessageBox.Show(
                "Este recurso está disponível apenas na versão completa do Cyreren BI.",
                "Compartilhamento não disponível",
                MessageBoxButton.OK,
                MessageBoxImage.Warning);
            return;
        }
        var licenca = await LicencaStorage.GetLicencaAsync();

        if (VisualizarClientes.IsChecked.Value)
        {
            // Activity uses the selected date, the selected and allowed periods, the activity
            // settings from preferences and the setting for ignoring returns.
            var clientesTipos = AtividadeService.GetAtividadeNaData(
                new ValraRen.Model.Elemento.Cliente(_virtualDatabase),
                _virtualDatabase.DataFinalSelecionada,
                _virtualDatabase.PeriodoSelecionado,
                _virtualDatabase.PeriodoPermitido,
                ConfiguracoesAtividade.GetFromPreferences(),
                Preferencias.GetPreferencias().DesconsiderarDevolucoes
            );
            // The item list is built by the lambda when it is invoked, not here; the dialog is
            // modal and owned by the main window.
            new frmPublicarInternet(new MapSharingAtividadeCliente(async () => await MapaAtividadeClienteItem.ListaAsync(_virtualDatabase, clientesTipos)), Nome, licenca.Chave, _virtualDatabase, PermiteCompartilhar).ShowDialog(Application.Current.MainWindow);
        }
        else
        {
            // Same computation as the client branch, but for cities.
            var cidadesTipos = AtividadeService.GetAtividadeNaData(
                new ValraRen.Model.Elemento.Cidade(_virtualDatabase),
                _virtualDatabase.DataFinalSelecionada,
                _virtualDatabase.PeriodoSelecionado,
                _virtualDatabase.PeriodoPermitido,
                ConfiguracoesAtividade.GetFromPreferences(),
                Preferencias.GetPreferencias().DesconsiderarDevolucoes
            );
            new frmPublicarInternet(new MapSharingAtividadeCidade(async () => await MapaAtividadeCidadeItem.ListaAsync(_virtualDatabase, cidadesTipos)), Nome, licenca.Chave, _virtualDatabase, PermiteCompartilhar).ShowDialog(Application.Current.MainWindow);
        }
    }
    #endregion


    public void Dispose()
    {
        var appMenu = Application.Current as App;
        // Removes both handlers added in the constructor so the App no longer references this
        // control.
        appMenu!.MenuVisivelChanged -= App_MenuVisivelChanged;
        appMenu.MenuFixadoChanged -= App_MenuFixadoChanged;
    }
    #endregion
}
