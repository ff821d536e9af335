/*
 * A WPF control that shows a heat map in a WebView2 browser. On load it takes the map kind from
 * saved preferences. It then navigates the web view to a URL built from that kind and the
 * database, and once navigation completes it sends the loaded records as JSON to the page's
 * carregaMapa function. _mapaCarregado stops a second navigation: clearing it and calling
 * CarregaMapaAsync reloads the page for a new kind, while Atualiza only re-sends data to a page
 * already loaded. It follows the app's menu visible and pinned state through App events, which
 * Dispose detaches, to decide when the map shows.
 */
using Microsoft.Web.WebView2.Core;
using Newtonsoft.Json;
using PropertyChanged;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Services.MapasOnline;
using ValraRen.Storages;
using ValraRen.Views.Controls.PopupSelecao;
using Serilog;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using eTipoSelecao = ValraRen.Views.Controls.PopupSelecao.eTipoSelecao;
using DD = ValraRen.VirtualDatabase.DataModel.Database;

namespace ValraRen.Views.Modulos.Mapas.Calor
{
    [AddINotifyPropertyChangedInterface]
    public partial class MapaCalor : UserControl, IModulo, IDisposable
    {
        public DD VirtualDatabase { get; set; }

        /// <summary>
        /// Stays true until UserControl_Loaded has finished, so setting the initial TipoMapa there
        /// neither reloads the map nor saves the preference through the selection handler.
        /// </summary>
        private bool _iniciando = true;

        //  Atributos
        private bool _mapaCarregado;
        /// <summary>
        /// Most recent list sent to the page; null until CarregaClientesMapa first runs, and read
        /// later by Compartilhar_Click.
        /// </summary>
        private List<Model.MapaCalor> _clientes;
        #region Propriedades poupáveis pelo Fody

        public bool LegendaVisivel { get; set; }

        public bool PermiteCompartilhar { get; set; }

        public eTipoSelecao TipoMapa { get; set; }

        public bool MenuEstaVisivel { get; private set; }

        public bool MenuEstaFixado { get; private set; }
        
        #endregion

        // Request da troca do tipo de relatório:
        // A troca do tipo de relatório implica na mudança do mapa na webview.
        public async void OnTipoMapaChanged()
        {
            // Fody's PropertyChanged weaver calls this by naming convention whenever TipoMapa is
            // set.
            try
            {
                if(_iniciando)
                    return;

                // Cleared so CarregaMapaAsync does not return early and navigates again with the
                // URL for the new kind.
                _mapaCarregado = false;
                await CarregaMapaAsync();
            }
            catch(Exception ex)
            {
                Log.Error(ex, "[Mapa de Calor]: Erro ao carregar mapa");

                MessageBox.Show("Desculpe, houve um problema ao carregar o mapa.\n\n" +
                                "Verifique sua conexão à internet e tente novamente mais tarde.",
                                "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Propriedade que define se o mapa deve estar visível ou não.
        /// </summary>
        public bool MapaVisivel 
            => !EstaProcessando
               && PossuiResultado 
               && (MenuEstaFixado || !MenuEstaVisivel);

        /// <summary>
        /// Propriedade que retorna o nome do módulo.
        /// </summary>
        public string Nome => "Mapa de Calor";

        /// <summary>
        /// Propriedade que retorna o tipo de módulo.
        /// </summary>
        public eModulo TipoModulo => eModulo.MapaCalor;

        /// <summary>
        /// FindResource throws if the resource key cannot be found in the control's resource
        /// lookup.
        /// </summary>
        public ImageSource Icone => (ImageSource)FindResource("IconeMapaCalor");

        public event EventHandler<NavegarModuloEventArgs> NavegarParaModulo;
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosRapidosAlterados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;

        public bool PermiteFiltros => true;

        /// <summary>
        /// Copies the current menu state right after subscribing, so MapaVisivel is correct before
        /// the first App event arrives.
        /// </summary>
        public MapaCalor(DD virtualDatabase, bool permiteExportar)
        {
            InitializeComponent();
            this.VirtualDatabase = virtualDatabase;
            this.PermiteCompartilhar = permiteExportar;

            App app = (App)Application.Current;

            app.MenuVisivelChanged += App_MenuVisivelChanged;
            MenuEstaVisivel = app.MenuVisivel;

            app.MenuFixadoChanged += App_MenuFixadoChanged;
            MenuEstaFixado = app.MenuFixado;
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
        /// Detaches the handlers added in the constructor; until this runs, the App events keep a
        /// reference to this control.
        /// </summary>
        public void Dispose()
        {
            App app = (App)Application.Current;
            app.MenuVisivelChanged -= App_MenuVisivelChanged;
            app.MenuFixadoChanged -= App_MenuFixadoChanged;
        }

        public bool TelaCheia { get; set; }

        public bool EstaProcessando { get; set; }
        public bool PermiteData => true;

        public bool TelaGrande { get; set; }

        public double LarguraMinimaTelaGrande { get; set; } = 800d;

        /// <summary>
        /// Counts as having results when there is no database at all, or when it has at least one
        /// sale.
        /// </summary>
        public bool PossuiResultado 
            => VirtualDatabase == null
               || VirtualDatabase.Vendas.Any();

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            Log.Information("[Mapa de calor]: Iniciando");

            try
            {
                // _iniciando is still true here, so this assignment does not load the map; the
                // first load comes from MapaWebView_Loaded.
                TipoMapa = GetTipoMapaPadrao();
                Log.Information("[Mapa de calor]: Iniciado com sucesso");

                TelemetriaStorage.RegistrarEvento(Nome);
            }
            catch(Exception ex)
            {
                Log.Error(ex, "[Mapa de calor]: Erro");

                TelemetriaStorage.RegistrarErro("Erro ao carregar módulo " + Nome);
            }
            finally
            {
                // Set in finally so later kind changes are handled even if startup failed.
                _iniciando = false;
            }
        }

        private eTipoSelecao GetTipoMapaPadrao()
        {
            var tipo = Preferencias.GetPreferencias().Desempenho_Mapa_Calor_Tipo;
            // A stored preference of Valor falls back to Quantidade when the database has no
            // values; any other stored kind is returned unchanged.
            if(tipo == eTipoSelecao.Valor && !VirtualDatabase.PossuiValor)
                return eTipoSelecao.Quantidade;

            return tipo;
        }

        private async void BotaoSelecaoVisualizar_SelecaoAlterada(object sender, EventArgs e)
        {
            try
            {
                if(_iniciando)
                    return;

                // Setting TipoMapa reloads the map through OnTipoMapaChanged before the filter
                // event fires and the choice is saved as the new default.
                TipoMapa = BotaoSelecaoVisualizar.TipoSelecao;
                FiltrosRapidosAlterados?.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(null));
                
                var prefs = Preferencias.GetPreferencias();
                prefs.Desempenho_Mapa_Calor_Tipo = TipoMapa;
                prefs.Salvar();
            }
            catch(Exception ex)
            {
                Log.Error(ex, "Erro ao carregar módulo {Titulo}", Nome);
                TelemetriaStorage.RegistrarErro("Erro ao carregar módulo " + Nome);
            }
        }

        private async Task CarregaMapaAsync()
        {
            // The web view may not exist yet; MapaWebView_Loaded calls this again once it does.
            if(MapaWebView == null)
                return;

            if(_mapaCarregado)
                return;
            // Set before the first await, so a second call made while loading returns early
            // instead of navigating twice.
            _mapaCarregado = true;
            
            var caminhoDoMapa = MapaCalorUrlServices.GetUrlMapaCalor(TipoMapa, VirtualDatabase);

            // The core must be initialized with the shared environment before CoreWebView2 can be
            // used.
            await MapaWebView.EnsureCoreWebView2Async(await WebView2EnviromentStorage.GetEnvironmentAsync());
            MapaWebView.CoreWebView2.Settings.IsStatusBarEnabled = false;
            MapaWebView.CoreWebView2.Navigate(caminhoDoMapa.ToString());
            // The handler removes itself after the first completion, so each navigation pushes the
            // data once and repeated loads do not stack handlers.
            MapaWebView.NavigationCompleted += MapaWebView_NavigationCompleted;

            Log.Information("[Mapa de calor]: Mapa carregado");
        }

        private async void MapaWebView_NavigationCompleted(object sender, CoreWebView2NavigationCompletedEventArgs e)
        {
            await CarregaClientesMapa();

            MapaWebView.NavigationCompleted -= MapaWebView_NavigationCompleted;
        }

        private async Task CarregaClientesMapa()
        {
            // Materialized into _clientes so the share dialog can reuse the same list without
            // querying again.
            _clientes = (await Model.MapaCalor.ListaAsync(VirtualDatabase, TipoMapa)).ToList();

            var json = JsonConvert.SerializeObject(_clientes, Newtonsoft.Json.Formatting.None);
            // The JSON is embedded as a JavaScript literal; a list of two records becomes
            // carregaMapa([{...},{...}]);.
            var script = $"carregaMapa({json});";

            // Atualiza can call this after _mapaCarregado is set but before initialization has
            // finished, so the core is made ready again before the script runs.
            await MapaWebView.EnsureCoreWebView2Async(await WebView2EnviromentStorage.GetEnvironmentAsync());
            await MapaWebView.ExecuteScriptAsync(script);
        }

        /// <summary>
        /// The first call only starts the page load, and the data then follows through
        /// NavigationCompleted; later calls re-send the data without reloading the page.
        /// </summary>
        public async Task Atualiza()
        {
            if(!_mapaCarregado)
            {
                await CarregaMapaAsync();
                return;
            }

            await CarregaClientesMapa();
            Log.Information("[Mapa de calor]: Mapa atualizado");
        }

        private void UserControl_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // The legend shows only above 900 pixels; at exactly 900 it is hidden.
            LegendaVisivel = ActualWidth > 900;
        }

        private async void Compartilhar_Click(object sender, RoutedEventArgs e)
        {
            // Demonstration sessions stop here with a warning, and no share dialog is opened.
            if(SessionSettings.EhDemonstracao)
            {
                MessageBox.Show("Este recurso está disponível apenas na versão completa do Cyreren BI.",
                                "Compartilhamento não disponível", MessageBoxButton.OK, MessageBoxImage.Warning);

                return;
            }

            var tipoMapa = ElementoFactory.GetElemento(TipoMapa, VirtualDatabase);
            var nomeTipoMapa = tipoMapa.NomeSingular;
            // A numeric column style gives a numeric format; every other style is shown as money.
            var formatoValor = tipoMapa.EstiloTotalColuna == eEstiloTotalColuna.Numerico
                              ? eFormatoValor.Numerico
                              : eFormatoValor.Dinheiro;

            // The lambda reads _clientes when it runs, so it shares the most recently loaded list;
            // before the map has loaded one, it loads the list itself.
            var sharingMapa = new MapSharingCalor(async () => (_clientes ?? (await Model.MapaCalor.ListaAsync(VirtualDatabase, TipoMapa)).ToList()).Cast<ILocalizavel>(),
                                                    formatoValor, nomeTipoMapa); // Tipo de exportação que deve ser usada

            // Opens as a modal dialog owned by the main window; the license key is null when the
            // session has no client.
            new frmPublicarInternet(
                sharingMapa,
                Nome,
                SessionSettings.Cliente?.ChaveLicenca,
                VirtualDatabase,
                PermiteCompartilhar).ShowDialog(Application.Current.MainWindow);
        }

        /// <summary>
        /// Usual first-load path, since CarregaMapaAsync returns early until the web view exists.
        /// </summary>
        private async void MapaWebView_Loaded(object sender, RoutedEventArgs e)
        {
            await CarregaMapaAsync();
        }
    }
}
