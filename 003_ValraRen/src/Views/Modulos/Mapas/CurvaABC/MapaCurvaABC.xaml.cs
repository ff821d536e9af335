/*
 * Shows an ABC-curve map inside an embedded WebView2 browser. On load it reads the class
 * percentages and the classification choice from stored preferences, asks a URL service for a map
 * address built from the database and those values, and sends the browser there. It follows the
 * application's menu visible and menu pinned state through events it subscribes to in the
 * constructor and removes in Dispose, and combines them with the processing flag and the sales
 * data to decide MapaVisivel. Once the first load has finished, the percentage selector and the
 * view selector each reload the map and write their values back to preferences. The share button
 * builds a sharing object that lists the curve data on demand and opens a publish dialog.
 */
using PropertyChanged;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Services.MapasOnline;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Services.Model;
using Serilog;
using System;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ValraRen.Views.Modulos.Mapas.CurvaABC
{
    public partial class MapaCurvaABC : IModulo, IDisposable, IMapa, INotifyPropertyChanged
    {
        /// <summary>
        /// Set in the finally of the Loaded handler, so it becomes true even when loading failed.
        /// Until then both selector handlers return early, so change events fired before or during
        /// the first load neither start a second load nor overwrite preferences.
        /// </summary>
        private bool _iniciado;

        public MapaCurvaABC(Database virtualDatabase, bool permiteExportar)
        {
            // DataContext is assigned before InitializeComponent so bindings declared in the XAML
            // resolve against this instance from the start.
            DataContext = this;

            InitializeComponent();

            VirtualDatabase = virtualDatabase;

            PermiteCompartilhar = permiteExportar;

            // The application object keeps a reference to this control through these handlers
            // until Dispose removes them. The current values are copied right away so MapaVisivel
            // is correct before any change event arrives.
            App app = (App)App.Current;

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

        public event EventHandler<NavegarModuloEventArgs> NavegarParaModulo;
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosRapidosAlterados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;
        public event PropertyChangedEventHandler PropertyChanged;

        public string Nome
        {
            get { return "Mapa de Curva ABC"; }
        }

        public eModulo TipoModulo
        {
            get { return eModulo.MapaCurvaABC; }
        }

        public ImageSource Icone
        {
            get { return (ImageSource)FindResource("IconeMapaCurvaABC"); }
        }

        public bool PermiteFiltros => true;

        public bool TelaCheia { get; set; }

        /// <summary>
        /// For example, with no processing, sales present, the menu visible and not pinned, this
        /// gives false; pinning the menu makes it true. The VirtualDatabase setter and the two menu
        /// setters raise change notification for this property.
        /// </summary>
        public bool MapaVisivel
        {
            get
            {
                return !EstaProcessando
                    && PossuiResultado
                    && (MenuEstaFixado || !MenuEstaVisivel);
            }
        }

        public bool EstaProcessando { get; set; }

        public bool PermiteData => true;

        public bool TelaGrande { get; set; }

        /// <summary>
        /// Percentages passed to the URL service and to the sharing lister. They start from
        /// preferences and are replaced by the selector's values, while FaixaABC holds the same
        /// numbers on the control side.
        /// </summary>
        private int _classeA;
        private int _classeB;
        private int _classeC;

        private Database _virtualDatabase;
        public Database VirtualDatabase
        {
            get { return _virtualDatabase; }
            set
            {
                // object.Equals handles null on either side. Assigning the same instance raises
                // nothing.
                if (object.Equals(_virtualDatabase, value))
                    return;

                _virtualDatabase = value;
                // PossuiResultado and MapaVisivel are notified together because both are computed
                // from the database.
                this.NotifyOfPropertyChange(m => m.PossuiResultado, m => m.MapaVisivel, m => m.VirtualDatabase);
            }
        }

        private bool _permiteCompartilhar;

        public bool PermiteCompartilhar
        {
            get { return _permiteCompartilhar; }
            set
            {
                if (_permiteCompartilhar == value)
                    return;

                _permiteCompartilhar = value;
                this.NotifyOfPropertyChange(m => m.PermiteCompartilhar);
            }
        }

        UserControl _mapaControle;

        public UserControl ControleMapa
        {
            get { return _mapaControle; }
            set
            {
                if (object.Equals(_mapaControle, value))
                    return;

                _mapaControle = value;
                this.NotifyOfPropertyChange(m => m.ControleMapa);
            }
        }

        private eTipoSelecao _classificarPor;

        public eTipoSelecao ClassificarPor
        {
            get { return _classificarPor; }
            set
            {
                if (_classificarPor == value)
                    return;

                _classificarPor = value;
                this.NotifyOfPropertyChange(m => m.ClassificarPor);
            }
        }

        private bool _menuEstaVisivel;

        public bool MenuEstaVisivel
        {
            get
            {
                return _menuEstaVisivel;
            }
            private set
            {
                if (_menuEstaVisivel == value)
                {
                    return;
                }

                _menuEstaVisivel = value;
                this.NotifyOfPropertyChange(m => m.MapaVisivel, m => m.MenuEstaVisivel);
            }
        }

        private bool _menuEstaFixado;

        public bool MenuEstaFixado
        {
            get
            {
                return _menuEstaFixado;
            }
            private set
            {
                if (_menuEstaFixado == value)
                {
                    return;
                }

                _menuEstaFixado = value;
                this.NotifyOfPropertyChange(m => m.MapaVisivel, m => m.MenuEstaFixado);
            }
        }

        public bool PossuiResultado
        {
            get
            {
                // A null database counts as having a result, so MapaVisivel cannot go false for
                // that reason alone. Otherwise at least one sale is needed.
                return VirtualDatabase == null
                    || VirtualDatabase.Vendas.Any();
            }
        }

        private double _larguraMinimaTelaGrande = 800d;

        public double LarguraMinimaTelaGrande
        {
            get
            {
                return _larguraMinimaTelaGrande;
            }
            set
            {
                if (_larguraMinimaTelaGrande == value)
                {
                    return;
                }

                _larguraMinimaTelaGrande = value;
                this.NotifyOfPropertyChange(m => m.LarguraMinimaTelaGrande);
            }
        }

        /// <summary>
        /// As an async void handler it catches every exception itself. A failure is logged and sent
        /// to telemetry but shows nothing to the user. Preferences are loaded before the map so the
        /// first URL uses the stored percentages and classification.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            Log.Information("[Mapa de Curva ABC]: Iniciando...");
            try
            {
                CarregaPreferencias();
                await CarregaMapaAsync();

                TelemetriaStorage.RegistrarEvento("Mapa de curva ABC");

                Log.Information("[Mapa de Curva ABC]: Carregado com sucesso");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Mapa de Curva ABC]: Erro");
                TelemetriaStorage.RegistrarErro("Erro ao carregar módulo " + Nome);
            }
            finally
            {
                _iniciado = true;

                Log.Information("[Mapa de Curva ABC]: Concluído");
            }
        }

        private void CarregaPreferencias()
        {
            var preferencias = Preferencias.GetPreferencias();

            _classeA = preferencias.CurvaABC_Mapa_ClasseA;
            _classeB = preferencias.CurvaABC_Mapa_ClasseB;
            _classeC = preferencias.CurvaABC_Mapa_ClasseC;

            FaixaABC.ClasseA = preferencias.CurvaABC_Mapa_ClasseA;
            FaixaABC.ClasseB = preferencias.CurvaABC_Mapa_ClasseB;
            FaixaABC.ClasseC = preferencias.CurvaABC_Mapa_ClasseC;

            ClassificarPor = preferencias.CurvaABC_Mapa_ClassificarPor;
        }

        private void SalvaPreferencias()
        {
            // Reads the percentages from FaixaABC, not from the fields. It only assigns values
            // onto the object returned by GetPreferencias and calls nothing else.
            var preferencias = Preferencias.GetPreferencias();

            preferencias.CurvaABC_Mapa_ClasseA = FaixaABC.ClasseA;
            preferencias.CurvaABC_Mapa_ClasseB = FaixaABC.ClasseB;
            preferencias.CurvaABC_Mapa_ClasseC = FaixaABC.ClasseC;

            preferencias.CurvaABC_Mapa_ClassificarPor = ClassificarPor;
        }

        private async Task CarregaMapaAsync()
        {
            // The URL is computed first. EnsureCoreWebView2Async must complete before CoreWebView2
            // is available, and it uses the environment from WebView2EnviromentStorage.
            Uri urlMapa = await MapaCurvaABCUrlServices.GetUrlMapaCurvaABCAsync(VirtualDatabase, ClassificarPor, _classeA, _classeB, _classeC);

            await MapaWebView.EnsureCoreWebView2Async(await WebView2EnviromentStorage.GetEnvironmentAsync());
            MapaWebView.CoreWebView2.Settings.IsStatusBarEnabled = false;
            MapaWebView.CoreWebView2.Navigate(urlMapa.ToString());
        }

        /// <summary>
        /// Reloads the map with the current fields. AtualizaMapaAsync below only forwards here, so
        /// both public entry points behave the same.
        /// </summary>
        public async Task Atualiza()
        {
            await CarregaMapaAsync();
        }

        public async Task AtualizaMapaAsync()
        {
            await Atualiza();
        }

        private async void SimpleButton_Click(object sender, RoutedEventArgs e)
        {
            // Demo sessions are stopped with a warning before the permission check is reached.
            if (SessionSettings.EhDemonstracao)
            {
                MessageBox.Show("Este recurso está disponível apenas na versão completa do Cyreren BI.", "Compartilhamento não disponível", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            if (!PermiteCompartilhar)
                throw new Exception("Usuário sem permissão para exportar");

            // The lister lambda captures this, so the data query runs only when the sharing object
            // invokes it, using the percentage and classification values current at that moment.
            // The eight strings are the database's plural labels for each measure type, in a fixed
            // order.
            var mapSharing = new MapSharingCurvaABC(
                async () => await MapaCurvaABCCliente.ListaAsync(VirtualDatabase, ClassificarPor, _classeA, _classeB, _classeC),
                VirtualDatabase.DescricaoTipoPlural(eTipo.Quilos),
                VirtualDatabase.DescricaoTipoPlural(eTipo.Litros),
                VirtualDatabase.DescricaoTipoPlural(eTipo.Metros),
                VirtualDatabase.DescricaoTipoPlural(eTipo.Valor1),
                VirtualDatabase.DescricaoTipoPlural(eTipo.Valor2),
                VirtualDatabase.DescricaoTipoPlural(eTipo.Valor3),
                VirtualDatabase.DescricaoTipoPlural(eTipo.Valor4),
                VirtualDatabase.DescricaoTipoPlural(eTipo.Valor5));

            // The license key from this call is passed into the dialog, which is shown modally and
            // owned by the main window.
            var licencaAtual = await LicencaStorage.GetLicencaAsync();

            new frmPublicarInternet(
                mapSharing,
                Nome,
                licencaAtual.Chave,
                VirtualDatabase,
                PermiteCompartilhar).ShowDialog(Application.Current.MainWindow);
        }

        public void Dispose()
        {
            // Removes both application subscriptions added in the constructor. Without this call
            // the application keeps this control reachable.
            App app = (App)App.Current;
            app.MenuVisivelChanged -= App_MenuVisivelChanged;
            app.MenuFixadoChanged -= App_MenuFixadoChanged;
        }

        private async void SeletorABCControl_PercentuaisAlterados(object sender, Controls.SeletorABC.PercentuaisAlteradosEventArgs e)
        {
            // Ignored until the first load has finished.
            if (!_iniciado)
                return;

            try
            {
                // The fields are updated before the reload so the new URL uses the new
                // percentages. Preferences are saved only after a successful reload. If the reload
                // fails, the fields keep the new values but the preferences are left as they were.
                this._classeA = e.ClasseA;
                this._classeB = e.ClasseB;
                this._classeC = e.ClasseC;
                await Atualiza();
                SalvaPreferencias();
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Mapa de Curva ABC]: Erro ao alterar percentuais");
                MessageBox.Show("Desculpe, houve um erro ao gerar o Mapa de Curva ABC.\n\nCaso o problema persista, tente reinstalar o Cyreren BI.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private async void BotaoSelecaoVisualizar_SelecaoAlterada(object sender, EventArgs e)
        {
            try
            {
                // Here the start-up guard sits inside the try, unlike the percentage handler. The
                // classification is taken from the selector button before the reload, so the URL
                // uses it.
                if (!_iniciado)
                    return;

                ClassificarPor = BotaoSelecaoVisualizar.TipoSelecao;
                await Atualiza();
                SalvaPreferencias();
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Mapa de Curva ABC]: Erro ao selecionar opção de valor");
                MessageBox.Show("Desculpe, houve um erro ao gerar o Mapa de Curva ABC.\n\nCaso o problema persista, tente reinstalar o Cyreren BI.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
    }
}
