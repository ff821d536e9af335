/*
 * Hosts a WebView2 map page and feeds it the clients loaded from the virtual database. When the
 * WebView loads, CarregaMapaAsync sets up WebView2 once and navigates to the map URL. After the
 * first navigation completes, CarregaClientesMapaAsync injects the client list as JSON and calls
 * the page's loadMapa. The page posts JSON messages back: "abrirurl" opens a web link, and
 * "dashboard" raises AdicionarAba with a sales dashboard tab filtered to one client. The share
 * button wraps the last loaded list for publishing, and the menu visible/pinned state is copied
 * from App events until Dispose.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Services.MapasOnline;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.VirtualDatabase.Model;
using ValraRen.Views.Pagina;
using Cyreren.Services.Model;
using Serilog;

namespace ValraRen.Views.Modulos.Mapas.Representantes {
    /// <summary>
    /// JSON shape posted by the page; an object-typed data is read by Newtonsoft as a primitive for
    /// JSON strings or a JObject for JSON objects.
    /// </summary>
    class WebMessage {
        public string action { get; set; }
        public object data { get; set; }
    }

    /// <summary>
    /// Payload of the "dashboard" action, parsed from the JSON text of WebMessage.data.
    /// </summary>
    class WebMessageCliente {
        public int ClienteID { get; set; }
        public string ClienteNome { get; set; }
    }

    public partial class MapaRepresentantes : UserControl, IModulo, IDisposable, INotifyPropertyChanged {
        private readonly Database _virtualDatabase;
        private readonly Usuario _usuario;
        private readonly string _token;
        private bool _mapaCarregado;
        /// <summary>
        /// Last list loaded for the map; null until the first load, and read by the sharing
        /// feature.
        /// </summary>
        private IEnumerable<ClienteMapaRepresentante> _clientes;

        public bool PermiteCompartilhar { get; set; }

        public bool MenuEstaVisivel { get; private set; }

        public bool MenuEstaFixado { get; private set; }

        public event EventHandler<NavegarModuloEventArgs> NavegarParaModulo;
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosRapidosAlterados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;
        public event PropertyChangedEventHandler PropertyChanged;

        public string Nome => "Mapa de Representantes";

        public eModulo TipoModulo => eModulo.MapaRepresentantes;

        public ImageSource Icone => (ImageSource)this.FindResource("IconeMapaRepresentante");

        public bool PermiteFiltros => true;
        public bool TelaCheia { get; set; }
        public bool EstaProcessando { get; set; }
        public bool PermiteData => true;
        public bool TelaGrande { get; set; }
        /// <summary>
        /// True when there is no database at all or it has at least one sale.
        /// </summary>
        public bool PossuiResultado
            => _virtualDatabase is null || _virtualDatabase.Vendas.Any();
        /// <summary>
        /// Example: results present, menu visible and not pinned gives false; pinning the menu or
        /// hiding it gives true.
        /// </summary>
        public bool MapaVisivel
            => PossuiResultado && (MenuEstaFixado || !MenuEstaVisivel);

        public double LarguraMinimaTelaGrande { get; set; } = 800;

        /// <summary>
        /// Seeds the menu flags from App's current values, because the change events only report
        /// later changes.
        /// </summary>
        public MapaRepresentantes(Database virtualDatabase) {
            InitializeComponent();

            _virtualDatabase = virtualDatabase;
            _usuario = SessionSettings.Usuario;
            _token = SessionSettings.Token;

            var app = (App)Application.Current;
            app.MenuVisivelChanged += App_MenuVisivelChanged;
            MenuEstaVisivel = app.MenuVisivel;

            app.MenuFixadoChanged += App_MenuFixadoChanged;
            MenuEstaFixado = app.MenuFixado;
        }

        private void CoreWebView2_WebMessageReceived(object sender, Microsoft.Web.WebView2.Core.CoreWebView2WebMessageReceivedEventArgs e) {
            // Only string messages are handled; a message posted as a JSON object yields no string
            // here, so it is ignored.
            string content = e.TryGetWebMessageAsString();

            if (string.IsNullOrEmpty(content))
                return;

            var webMessage = Newtonsoft.Json.JsonConvert.DeserializeObject<WebMessage>(content);

            // A payload that is literally JSON null deserializes to null.
            if(webMessage == null)
                return;

            // Action names are compared exactly and are case-sensitive; any other action is
            // ignored.
            if (webMessage.action == "abrirurl") {
                if (webMessage.data == null) {
                    return;
                }

                AbrirUrl(webMessage.data.ToString());
            }

            if (webMessage.action == "dashboard") {
                if (webMessage.data == null) {
                    return;
                }

                AbrirDashboard(webMessage.data);
            }
        }

        private void App_MenuFixadoChanged(object sender, MenuFixadoAlteradoEventArgs e)
            => MenuEstaFixado = e.MenuFixado;

        private void App_MenuVisivelChanged(object sender, MenuVisivelAlteradoEventArgs e)
            => MenuEstaVisivel = e.MenuVisivel;

        private void AbrirUrl(string url) {
            if (!Uri.TryCreate(url, UriKind.Absolute, out var uri)
                || (uri.Scheme != Uri.UriSchemeHttp && uri.Scheme != Uri.UriSchemeHttps)) {
                return;
            }

            // UseShellExecute hands the URL to the system's default handler, normally the browser.
            System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(url) { UseShellExecute = true });
        }

        private void AbrirDashboard(object clienteObject) {
            if (clienteObject == null) {
                return;
            }

            // data was a JObject, so ToString gives its JSON text, which is parsed again into the
            // typed client.
            var cliente = Newtonsoft.Json.JsonConvert.DeserializeObject<WebMessageCliente>(clienteObject.ToString());

            // Keeps every current filter except favorites and adds one favorite filter for the
            // clicked client; it uses cliente, so it runs only after the null check below.
            IList<Filtro> GetFiltros() {
                var filtros = _virtualDatabase.Filtros.ToList();
                filtros.RemoveAll(f => f.Tipo == eTipo.Favorito);
                filtros.Add(new Filtro(eTipo.Favorito, cliente.ClienteID, cliente.ClienteNome));
                return filtros;
            }

            if (cliente == null) {
                return;
            }

            var filtros = GetFiltros();

            AdicionarAbaEventArgs e = new AdicionarAbaEventArgs(
                    new PaginaView(eModulo.DashboardVendas, null, filtros, _virtualDatabase.GetPeriodoSelecionado())
                );
            // Invoke is called without a null check, so a subscriber to AdicionarAba must exist
            // when the page asks for a dashboard.
            AdicionarAba.Invoke(this, e);
        }

        private async void UserControl_Loaded(object sender, RoutedEventArgs e) {
            Log.Information("[Mapa de representantes]: Iniciando");
            try {

                // Sharing is allowed in demo mode, when there is no session user, or when the user
                // may export.
                PermiteCompartilhar =
                    SessionSettings.EhDemonstracao ||
                    _usuario == null ||
                    _usuario.PermiteExportar;

                Log.Information("[Mapa de representantes]: Iniciado com sucesso");

                TelemetriaStorage.RegistrarEvento($"Mapa de representantes");
            }
            catch (Exception ex) {
                Log.Error(ex, "[Mapa de representantes]: Erro");
                TelemetriaStorage.RegistrarErro($"Erro ao carregar módulo {Nome}");
            }
            finally {
                Log.Information("[Mapa de representantes]: Finalizado");
            }
        }

        /// <summary>
        /// Runs at most once: the flag is set before any await, so a second Loaded event does not
        /// create a second WebView2 or navigation.
        /// </summary>
        private async Task CarregaMapaAsync() {
            if (MapaWebView == null) {
                return;
            }

            if (_mapaCarregado) {
                return;
            }

            _mapaCarregado = true;

            var urlMapa = MapaRepresentanteUrlServices.GetUrlMapaRepresentante();
            // CoreWebView2 is null until this await completes, so settings and Navigate must
            // follow it.
            await MapaWebView.EnsureCoreWebView2Async(await WebView2EnviromentStorage.GetEnvironmentAsync());
            MapaWebView.CoreWebView2.Settings.IsStatusBarEnabled = false;
            MapaWebView.CoreWebView2.Navigate(urlMapa.ToString());

            // The handlers are attached after Navigate is called; the completion handler detaches
            // itself after its first run.
            MapaWebView.NavigationCompleted += MapaWebView_NavigationCompleted;
            MapaWebView.CoreWebView2.WebMessageReceived += CoreWebView2_WebMessageReceived;
        }

        /// <summary>
        /// Refreshing reloads and re-injects the clients without navigating the page again.
        /// </summary>
        public async Task Atualiza () {
            await CarregaClientesMapaAsync();
        }

        /// <summary>
        /// The ArgumentException for an empty or missing list is what SimpleButton_Click catches to
        /// show its message.
        /// </summary>
        public MapSharingBase GetMapaCompartilhado() {
            if (_clientes == null || !_clientes.Any()) {
                throw new ArgumentException("Mapa sem clientes", nameof(_clientes));
            }

            // The delegate reads _clientes when it runs, so a refresh after this call changes what
            // is shared.
            return new MapSharingRepresentante(
                async () => await Task.Run(() => _clientes)
            );
        }

        private async void SimpleButton_Click(object sender, RoutedEventArgs e) {
            if (SessionSettings.EhDemonstracao) {
                MessageBox.Show("Este recurso está disponível apenas na versão completa do Cyreren BI.", "Compartilhamento não disponível", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            MapSharingBase mapSharing;
            try {
                mapSharing = GetMapaCompartilhado();
            }
            catch (ArgumentException) {
                MessageBox.Show("Não há clientes para compartilhar no momento.", "Compartilhamento não disponível", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            var licenca = await LicencaStorage.GetLicencaAsync();

            // With no session user, export is passed as false here, even though
            // PermiteCompartilhar treats that case as allowed.
            new frmPublicarInternet(mapSharing, Nome, licenca.Chave, _virtualDatabase, _usuario?.PermiteExportar ?? false)
                .ShowDialog(Application.Current.MainWindow);
        }

        /// <summary>
        /// Every exception during unsubscription is swallowed, so disposing never throws.
        /// </summary>
        public void Dispose() {
            try {
                MapaWebView.CoreWebView2.WebMessageReceived -= CoreWebView2_WebMessageReceived;

                App app = (App)Application.Current;
                app.MenuVisivelChanged -= App_MenuVisivelChanged;
                app.MenuFixadoChanged -= App_MenuFixadoChanged;
            }
            catch { }
        }

        /// <summary>
        /// async void handler, so failures are caught here: the user sees a connection message and
        /// the error is logged.
        /// </summary>
        private async void MapaWebView_Loaded(object sender, RoutedEventArgs e) {
            try {
                await CarregaMapaAsync();
            }
            catch (Exception ex) {
                MessageBox.Show("Desculpe, não foi possível abrir o mapa no momento. Verifique sua conexão à internet e tente novamente em alguns instantes.", "Erro ao abrir mapa", MessageBoxButton.OK, MessageBoxImage.Error);
                Log.Error(ex, "[Mapa de representantes]: Erro");
            }
        }

        private async void MapaWebView_NavigationCompleted(object sender, Microsoft.Web.WebView2.Core.CoreWebView2NavigationCompletedEventArgs e) {

            // Clients can be injected only once the page has loaded, because the script calls the
            // page's own loadMapa.
            await CarregaClientesMapaAsync();

            MapaWebView.NavigationCompleted -= MapaWebView_NavigationCompleted;
        }

        private async Task CarregaClientesMapaAsync() {
            _clientes = await ClienteMapaRepresentante.ListaAsync(_virtualDatabase);
            
            // Serializar para JSON
            var jsonSettings = new JsonSerializerSettings
            {
                ContractResolver = new CamelCasePropertyNamesContractResolver()
            };

            var clientesJson = JsonConvert.SerializeObject(_clientes, jsonSettings);

            // The list is assigned first so that loadMapa finds window.clientes already set when
            // it runs.
            var script = $@"window.clientes = {clientesJson};
window.loadMapa();";

            // Injetar no JS
            await MapaWebView.EnsureCoreWebView2Async(await WebView2EnviromentStorage.GetEnvironmentAsync());
            await MapaWebView.ExecuteScriptAsync(script);
        }
    }
}
