/*
 * Side panel that, while visible, loads and shows the data of the clients in ClientesSelecionados
 * from VirtualDatabase. A change to either dependency property, or the panel becoming visible,
 * starts AtualizaAsync. That method computes PainelClienteDados on the thread pool and maps its
 * totals to coloured ItemValor rows. For a single client with a CNPJ, it also fetches register
 * data from ReceitaServices. The _carga counter numbers each load, so only the newest one
 * publishes results and clears Carregando.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Cyreren.Helpers.Extensions;
using Serilog;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Services.Receita;
using ValraRen.Storages;
using ValraRen.Views.Modulos;
using ValraRen.Views.Modulos.Clientes.Clientes.Abas.Contato;
using ValraRen.Views.Pagina;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Paineis.PainelCliente;

/// <summary>
/// The client side panel of the reports: the clients selected in the report's grid, from the
/// report's loaded database (PainelClienteDados), with the CNPJ's register contacts and the
/// client's notes. It loads only while shown. Its close button raises BotaoFecharClicado; "Abrir"
/// asks for the client's tab (eModulo.Clientes) through AdicionarAba.
/// </summary>
public partial class PainelClienteControl : UserControl, INotifyPropertyChanged
{
    public static readonly DependencyProperty VirtualDatabaseProperty =
        DependencyProperty.Register(nameof(VirtualDatabase), typeof(Database), typeof(PainelClienteControl),
                                    new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnParametrosAlterados));

    public Database? VirtualDatabase
    {
        get => (Database?)GetValue(VirtualDatabaseProperty);
        set => SetValue(VirtualDatabaseProperty, value);
    }

    /// <summary>
    /// Client IDs picked in the report grid; null is treated as an empty selection.
    /// </summary>
    public static readonly DependencyProperty ClientesSelecionadosProperty =
        DependencyProperty.Register(nameof(ClientesSelecionados), typeof(int[]), typeof(PainelClienteControl),
                                    new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnParametrosAlterados));

    public int[]? ClientesSelecionados
    {
        get => (int[]?)GetValue(ClientesSelecionadosProperty);
        set => SetValue(ClientesSelecionadosProperty, value);
    }

    public PainelClienteDados? Dados { get; private set; }
    public List<ItemValor> Totais { get; private set; } = [];
    public DadosReceita? DadosReceita { get; private set; }
    public bool Carregando { get; private set; }
    /// <summary>
    /// True only when exactly one client matched, because Carrega sets Cliente only when the count
    /// is 1.
    /// </summary>
    public bool ClienteUnico => Dados?.Cliente != null;
    /// <summary>
    /// False while Dados is null, since null &gt; 0 is false.
    /// </summary>
    public bool PossuiClientes => Dados?.Quantidade > 0;
    public IPreferencias Preferencias => Services.Preferencias.GetPreferencias();

    public event EventHandler? BotaoFecharClicado;
    public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;
    public event PropertyChangedEventHandler? PropertyChanged;

    /// <summary>
    /// Numbers the loads. Each call increments it, and every await is followed by a comparison
    /// against it.
    /// </summary>
    private int _carga;

    public PainelClienteControl()
    {
        InitializeComponent();
        // Changes made while hidden did not load anything, so showing the panel catches up.
        IsVisibleChanged += (_, _) => { if (IsVisible) _ = AtualizaAsync(); };
    }

    private static void OnParametrosAlterados(DependencyObject d, DependencyPropertyChangedEventArgs e)
    {
        // A hidden panel skips the load and leaves it to the IsVisibleChanged handler.
        if (d is PainelClienteControl painel && painel.IsVisible)
            _ = painel.AtualizaAsync();
    }

    /// <summary>
    /// A newer load (another selection) makes the results of an older one be dropped.
    /// </summary>
    private async Task AtualizaAsync()
    {
        var database = VirtualDatabase;
        var ids = ClientesSelecionados ?? [];
        // Incremented before the null check, so even a call without a database makes any load
        // still running drop its results.
        var carga = ++_carga;
        if (database == null) return;

        Carregando = true;
        try
        {
            // Preferences are read on the calling thread before the background work starts.
            var configuracoes = ConfiguracoesAtividade.GetFromPreferences();
            var desconsiderarDevolucoes = Preferencias.DesconsiderarDevolucoes;
            var dados = await Task.Run(() => PainelClienteDados.Carrega(database, ids, configuracoes, desconsiderarDevolucoes));
            // Example: load 1 is running when the selection changes and load 2 sets _carga to 2.
            // When load 1 finishes, 1 ≠ 2, so it returns without touching Dados, and its finally
            // leaves Carregando alone.
            if (carga != _carga) return;

            Dados = dados;
            Totais = dados.Totais.Select(total => new ItemValor(total.Elemento.NomePlural, total.ValorFormatado, CorValor(total),
                                                                total.Elemento.Icone, total.Elemento.TipoElemento.GetOrder())).ToList();
            // Cleared before the fetch, so the previous client's register data is never shown
            // beside the new client.
            DadosReceita = null;
            var cnpj = dados.Cliente?.CnpjTotal;
            // With several clients, Cliente is null and so is cnpj. The method returns here, and
            // finally still clears Carregando.
            if (string.IsNullOrWhiteSpace(cnpj)) return;
            var dadosReceita = await ReceitaServices.GetDadosReceita(cnpj, SessionSettings.Token ?? "", new GetDadosReceitaOptions(), CancellationToken.None);
            // Checked again because the selection may have changed during the network call.
            if (carga == _carga)
                DadosReceita = dadosReceita;
        }
        catch (Exception ex)
        {
            // Errors are only logged; Dados and Totais keep whatever was set before the failure.
            Log.Error(ex, "[Painel do cliente]: Erro");
        }
        finally
        {
            if (carga == _carga)
                Carregando = false;
        }
    }

    /// <summary>
    /// Money in the positive or negative colour, other values in the text colour, as an order's
    /// details colour them.
    /// </summary>
    private SolidColorBrush CorValor(PainelClienteDados.Total total) =>
        (SolidColorBrush)FindResource(total.Elemento.Type != typeof(decimal) ? "Texto" : total.Valor >= 0 ? "DinheiroPositivo" : "DinheiroNegativo");

    private void BotaoFechar_Click(object sender, RoutedEventArgs e) => BotaoFecharClicado?.Invoke(this, EventArgs.Empty);

    private void BotaoAbrir_Click(object sender, RoutedEventArgs e)
    {
        // Acts only when a single client is shown.
        if (Dados?.Cliente is not { } cliente || VirtualDatabase is null) return;

        // Opens the Clientes module on this client's ID, with a new list holding the database's
        // current filters.
        var pagina = new PaginaView(eModulo.Clientes, new ConfiguracoesRepresentanteView(cliente.ID), VirtualDatabase.Filtros.ToList());
        AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(pagina));
    }
}
