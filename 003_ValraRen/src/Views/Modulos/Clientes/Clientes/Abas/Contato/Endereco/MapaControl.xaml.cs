/*
 * Shows a small static map for a client's coordinates and offers a command that opens the location
 * with the system's default handler. Assigning the `Cliente` dependency property calls `Atualiza`.
 * `Atualiza` cancels any pending map load and starts a new one with a fresh token, so a load for a
 * replaced client is cancelled. `LoadURLMapa` clears the URL, skips clients whose latitude and
 * longitude are both empty or "0", and otherwise asks the static map service for a 200×200 image
 * URL, with `CarregandoMapa` set for the duration. Cancellation or any failure hides the map.
 * Property change notifications come from the class-level attribute.
 */
using System;
using System.Diagnostics;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using PropertyChanged;
using ValraRen.Helpers;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Clientes.Clientes.Abas.Contato.Endereco;

[AddINotifyPropertyChangedInterface]
public partial class MapaControl : UserControl
{
    /// <summary>
    /// Registered in the static constructor so its metadata can point at `OnPropriedadeAlterada`.
    /// </summary>
    public static readonly DependencyProperty ClienteProperty;

    public static readonly DependencyProperty GoogleMapsURLProperty = DependencyProperty.Register(
        "GoogleMapsURL",
        typeof(string),
        typeof(MapaControl),
        new FrameworkPropertyMetadata()
    );

    public Cliente Cliente
    {
        get => (Cliente)GetValue(ClienteProperty);
        set => SetValue(ClienteProperty, value);
    }

    public string GoogleMapsURL
    {
        get => (string)GetValue(GoogleMapsURLProperty);
        set => SetValue(GoogleMapsURLProperty, value);
    }

    static MapaControl()
    {
        ClienteProperty = DependencyProperty.Register(
            nameof(Cliente),
            typeof(Cliente),
            typeof(MapaControl),
            new FrameworkPropertyMetadata
            {
                BindsTwoWayByDefault = false,
                PropertyChangedCallback = OnPropriedadeAlterada
            }
        );
    }

    /// <summary>
    /// Runs on every change of `Cliente`, including a change to null, which `Atualiza` then
    /// ignores.
    /// </summary>
    private static void OnPropriedadeAlterada(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        if (dependencyObject is MapaControl l)
        {
            l.Atualiza();
        }
    }

    public Uri MapaClienteUrl { get; private set; }

    public bool MapaVisivel { get; private set; }

    public bool CarregandoMapa { get; private set; }

    private CancellationTokenSource _cts = new();

    public MapaControl()
    {
        InitializeComponent();
    }

    public void Atualiza()
    {
        if (Cliente == null)
        {
            return;
        }

        // Cancels the previous load's token before swapping in a new source. The returned task is
        // not awaited, which works because `LoadURLMapa` handles its own exceptions.
        _cts.Cancel();
        _cts = new CancellationTokenSource();
        LoadURLMapa(Cliente, _cts.Token);
    }

    public async Task LoadURLMapa(Cliente cliente, CancellationToken ct)
    {
        try
        {
            MapaClienteUrl = null;

            if (ct.IsCancellationRequested)
            {
                return;
            }

            // The map is hidden only when both coordinates are empty or "0"; latitude "0" with
            // longitude "-46.6" still requests a map.
            if (cliente.Latitude == "" || cliente.Latitude == "0")
            {
                if (cliente.Longitude == "" || cliente.Longitude == "0")
                {
                    MapaClienteUrl = null;
                    MapaVisivel = false;
                    return;
                }
            }

            CarregandoMapa = true;

            var coords = new ( string latitude, string longitude )[] { (cliente.Latitude, cliente.Longitude) };

            var options = new GoogleStaticMapService.StaticMapOptions
            {
                Zoom = 4,
                MarkerSize = Model.eMarkerSize.Mid,
                MillisecondsBeforeCallApi = 1000
            };

            // A cancelled token surfaces here as `OperationCanceledException`, which clears the
            // URL and hides the map.
            var urlMapa = await GoogleStaticMapService.GetCustomerStaticMapUrl(coords, 200, 200, ct, options);

            MapaClienteUrl = urlMapa;
            MapaVisivel = true;
        }
        catch (OperationCanceledException)
        {
            MapaClienteUrl = null;
            MapaVisivel = false;
        }
        catch
        {
            MapaClienteUrl = null;
            MapaVisivel = false;
        }
        finally
        {
            CarregandoMapa = false;
        }
    }

    private string GetMapaUrl()
    {

        // An explicit `GoogleMapsURL` takes priority over the coordinates.
        if (!string.IsNullOrEmpty(GoogleMapsURL))
        {
            return GoogleMapsURL;
        }

        if (Cliente == null)
        {
            return null;
        }

        // Coordinates are joined with "+", so latitude "-23.5" and longitude "-46.6" give a query
        // of "-23.5+-46.6".
        return "http://maps.google.com/maps?q=" + Cliente.Latitude + "+" + Cliente.Longitude;
    }

    /// <summary>
    /// Each read builds a new `Command`; a null URL makes it do nothing.
    /// </summary>
    public ICommand AbrirNoMaps
    {
        get
        {
            return new Command(() =>
            {
                var url = GetMapaUrl();
                if (url == null)
                {
                    return;
                }

                // `UseShellExecute` lets the operating system open the URL with its default
                // handler.
                Process
                    .Start(new ProcessStartInfo(url)
                    {
                        UseShellExecute = true
                    });
            });
        }
    }
}
