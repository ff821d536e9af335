/*
 * Shows a static map of where the customers behind the current sales are, and opens a
 * representatives map tab on click. Assigning Options runs Atualiza through the property callback.
 * Atualiza clears the previous result and cancels any earlier request by replacing its token
 * source. It then joins the database's customers with Options.Vendas, keeps those with a usable
 * latitude, and asks GoogleStaticMapService for a map URL. MapaClientesUrl and SemClientes raise
 * PropertyChanged for the view's bindings. BotaoMapa_Click builds a PaginaView from the options'
 * filters and period and passes it to AdicionarAba subscribers.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using PropertyChanged;
using Cyreren.Helpers.Datas;
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Views.Pagina;
using Cyreren.Services.Model;

namespace ValraRen.Views.Modulos.Acompanhamento.Controls.MapaVendas
{
    public partial class MapaVendasControl : UserControl, INotifyPropertyChanged
    {
        #region Propriedades DependencyProperty

        /// <summary>
        /// The callback starts Atualiza without awaiting it, so the property set returns while the
        /// map request is still running; a later Options change starts a new run that cancels this
        /// one.
        /// </summary>
        public static readonly DependencyProperty OptionsProperty =
            DependencyProperty.Register(nameof(Options), typeof(MapaVendasOptions), typeof(MapaVendasControl),
                new FrameworkPropertyMetadata(default(MapaVendasOptions))
                {
                    PropertyChangedCallback = (dependencyObject, e) => (dependencyObject as MapaVendasControl)?.Atualiza()
                });

        /// <summary>
        /// Opções a serem utilizadas para exibição do mapa de vendas.
        /// </summary>
        public MapaVendasOptions Options
        {
            get { return (MapaVendasOptions)GetValue(OptionsProperty); }
            set { SetValue(OptionsProperty, value); }
        }


        #endregion

        #region Propriedades ViewModel

        /// <summary>
        /// Token source of the most recent Atualiza run; it is replaced on every run so that older
        /// requests can be cancelled.
        /// </summary>
        private CancellationTokenSource _cts;

        /// <summary>
        /// URL do mapa de clientes.
        /// </summary>
        public Uri MapaClientesUrl
        {
            get => _mapaClientesUrl;
            private set
            {
                // Skips equal values so bindings are not notified when nothing changed.
                if (_mapaClientesUrl == value)
                    return;

                _mapaClientesUrl = value;
                OnPropertyChanged();
            }
        }
        private Uri _mapaClientesUrl;

        /// <summary>
        /// Indica se não há clientes para exibir na tela.
        /// </summary>
        public bool SemClientes
        {
            get => _semClientes;
            private set
            {
                if (_semClientes == value)
                    return;

                _semClientes = value;
                OnPropertyChanged();
            }
        }
        private bool _semClientes;

        #endregion

        #region Construtor

        /// <summary>
        /// Constrói nova instância de <see cref="MapaVendasControl"/>.
        /// </summary>
        public MapaVendasControl ()
        {
            InitializeComponent();
        }

        #endregion

        /// <summary>
        /// Evento disparado quando o botão do Mapa de Vendas for clicado.
        /// </summary>
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// CallerMemberName fills in the name of the calling property, so setters call this with no
        /// argument.
        /// </summary>
        protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Atualiza o mapa de vendas.
        /// </summary>
        private async Task Atualiza ()
        {
            // With no options, the current map and empty flag are left as they are.
            if (Options == null)
                return;

            // Clears the old result first so the view does not show a stale map while the new one
            // loads.
            MapaClientesUrl = null;
            SemClientes = false;
            // Cancels the previous run's token before replacing it, so its still pending map
            // request gets a cancellation.
            _cts?.Cancel();
            _cts = new CancellationTokenSource();
            Periodo periodo = Options.Periodo;

            if (!Options.Periodo.Equals(periodo))
                return;

            // The join pairs each customer with each of its sales, and the grouping then folds
            // them back into one entry: a customer with three sales gives one coordinate pair, and
            // a customer with no sale in Options.Vendas drops out. The query is deferred, so it is
            // evaluated in Any and again by the map service.
            var clientes = Options.Database.ClientesForaPeriodo
                .Join(
                    Options.Vendas,
                    cliente => cliente.ID,
                    venda => venda.ClienteID,
                    (cliente, venda) => new { cliente, venda }
                )
                .Where(a => !string.IsNullOrEmpty(a.cliente.Latitude) && a.cliente.Latitude != "0")
                .GroupBy(a => a.cliente, a => a.venda)
                .Select(g => new ValueTuple<string, string>(g.Key.Latitude, g.Key.Longitude));

            // When no pair has a latitude other than "" or "0", the empty state is shown and the
            // map service is not called.
            if (clientes == null || !clientes.Any(x => x.Item1 != "" && x.Item1 != "0"))
            {
                MapaClientesUrl = null;
                SemClientes = true;
                return;
            }
          
            // Requests a 400 by 400 map at zoom 3 with tiny markers and MillisecondsBeforeCallApi
            // set to 1000. Passing this run's token lets a newer Atualiza cancel the request.
            Uri mapUrl = await GoogleStaticMapService.GetCustomerStaticMapUrl(clientes, 400, 400, _cts.Token, new GoogleStaticMapService.StaticMapOptions
            {
                Zoom = 3,
                MarkerSize = eMarkerSize.Tiny,
                MillisecondsBeforeCallApi = 1000
            });
            MapaClientesUrl = mapUrl;
        }

        /// <summary>
        /// O botão do mapa de vendas foi clicado.
        /// </summary>
        private void BotaoMapa_Click(object sender, RoutedEventArgs e)
        {
            // Without options there is no period or filter to open a page with, so the click does
            // nothing.
            if (Options == null)
                return;

            // ToList copies the database's filters into a new list for the page.
            PaginaView paginaView = new PaginaView(eModulo.MapaRepresentantes,
                null,
                Options.Database.Filtros.ToList(),
                Options.Periodo);

            // The tab is only added if someone subscribes to AdicionarAba.
            AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(
                paginaView
            ));
        }
    }
}
