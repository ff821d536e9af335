/*
 * Shows one client at a time, picked from the clients that have filtered sales, along with that
 * client's overview, most-bought items, recommendations and company-register data. The constructor
 * keeps an optional client ID from the module settings. Loaded restores the saved tab, runs
 * Atualiza, and only then sets _iniciado. Atualiza rebuilds the list, reselects the remembered
 * client or the first one, and awaits CarregaClienteAsync. After start-up, changing
 * ClienteSelecionado starts CarregaClienteAsync without awaiting it. That method loads the
 * overview, the purchases and recommendations, and the register lookup in separate steps, and logs
 * each step's failure on its own.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Threading;
using Serilog;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.Views.Modulos;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Services.Receita;
using ValraRen.Views.Modulos.Clientes.Clientes.Abas.Contato;
using Views.Modulos.Clientes.Clientes.Abas.MaisComprados;
using Views.Modulos.Clientes.Clientes.Abas.ProdutosRecomendados;
using Views.Modulos.Clientes.Clientes.Abas.VisaoGeral;
using Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.Avaliacao;
using ValraRen.Services.AvaliacaoInteligente;

namespace Views.Modulos.Clientes.Clientes;

/// <summary>
/// The client screen: one client of the filtered sales, chosen from a list, with its overview
/// (value, status per month, rating, monthly sales, indicators), its contact and address tab, its
/// notes, its most-bought items tab and the products it has not bought that the other clients of
/// its state buy (recommendations). The client comes from a
/// ConfiguracoesRepresentanteView, else the first client of the list. The tab that opens first is
/// the preference Cliente_AbaInicial, and choosing another tab saves it there.
/// </summary>
public partial class ClientesView : UserControl, IModulo, INotifyPropertyChanged
{
    /// <summary>
    /// This is the client ID to keep across reloads. It comes from the module settings at
    /// construction and follows every selection change.
    /// </summary>
    private int? _clienteID;
    /// <summary>
    /// This stays false until the first Loaded finishes, so the initial tab assignment does not
    /// save the preference and the initial selection does not start a second load. Because it is
    /// set in a finally block, later selections still load after a failed first load.
    /// </summary>
    private bool _iniciado;

    public Database VirtualDatabase { get; }
    public List<Cliente> ListaClientes { get; private set; } = [];
    public HistoricoVM Historico { get; } = new();
    public MaisCompradosVM MaisComprados { get; }
    public RecomendacoesVM Recomendacoes { get; } = new();
    public List<ListaMaisVendidosItem> ListaMaisPopulares { get; private set; } = [];
    public List<ListaSatisfacaoItem> ListaMaiorSatisfacao { get; private set; } = [];
    public List<ListaNovosProdutosItem> ListaNovosProdutos { get; private set; } = [];

    private List<AvaliacaoItem> _avaliacoes = [];
    /// <summary>
    /// The overview's rating card: the client's smart rating, when the overview shows it.
    /// </summary>
    public List<AvaliacaoItem> Avaliacoes
    {
        get => _avaliacoes;
        private set { _avaliacoes = value; OnPropertyChanged(nameof(Avaliacoes)); }
    }

    private DadosReceita? _dadosReceita;
    /// <summary>
    /// The company register's data of the chosen client's CNPJ (contacts for the contact tab).
    /// </summary>
    public DadosReceita? DadosReceita
    {
        get => _dadosReceita;
        private set { _dadosReceita = value; OnPropertyChanged(nameof(DadosReceita)); }
    }

    private Cliente? _clienteSelecionado;
    public Cliente? ClienteSelecionado
    {
        get => _clienteSelecionado;
        set
        {
            // Reselecting the same client, by reference or by Cliente's Equals, does not reload
            // anything.
            if (Equals(_clienteSelecionado, value)) return;
            _clienteSelecionado = value;
            _clienteID = value?.ID;
            OnPropertyChanged(nameof(ClienteSelecionado));
            // The task is discarded, so overlapping loads can run when selections change quickly.
            // CarregaClienteAsync checks the selection before publishing DadosReceita.
            if (_iniciado)
                _ = CarregaClienteAsync();
        }
    }

    public ClientesView(Database virtualDatabase, IConfiguracoesModulo? configuracoes)
    {
        VirtualDatabase = virtualDatabase;
        // The as cast gives null for a missing or different settings type, and Atualiza then falls
        // back to the first client.
        _clienteID = (configuracoes as ConfiguracoesRepresentanteView)?.ClienteID;
        InitializeComponent();
        // This must follow InitializeComponent, because dataGridMaisComprados exists only after
        // it.
        MaisComprados = new MaisCompradosVM(dataGridMaisComprados);
        // DataContext is set last, so the bindings see MaisComprados already built.
        DataContext = this;
    }

    public eModulo TipoModulo => eModulo.Clientes;
    public string Nome => "Clientes";
    public ImageSource? Icone => TryFindResource("IconeMenuClientes") as ImageSource;
    public bool PermiteFiltros => true;
    public bool PermiteData => true;
    public bool TelaGrande { get; set; }
    public double LarguraMinimaTelaGrande { get; set; } = 800;

    private bool _estaProcessando;
    public bool EstaProcessando
    {
        get => _estaProcessando;
        set { _estaProcessando = value; OnPropertyChanged(nameof(EstaProcessando)); }
    }

    public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;
    public event EventHandler<NavegarModuloEventArgs>? NavegarParaModulo;
    public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosRapidosAlterados;
    public event EventHandler<DataSelecionadaRelatorioEventArgs>? DataSelecionada;
    public event PropertyChangedEventHandler? PropertyChanged;

    private async void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
        try
        {
            var abaInicial = Preferencias.GetPreferencias().Cliente_AbaInicial;
            // The tab whose Tag equals the saved preference is selected, else the first tab. The
            // SelectionChanged this raises is ignored because _iniciado is still false.
            Abas.SelectedItem = Abas.Items.OfType<TabItem>().FirstOrDefault(aba => Equals(aba.Tag, abaInicial)) ?? Abas.Items[0];

            await Atualiza();
            TelemetriaStorage.RegistrarEvento("Clientes");
        }
        catch (Exception ex)
        {
            Log.Error(ex, "Erro ao carregar módulo {Nome}", Nome);
            TelemetriaStorage.RegistrarErro($"Erro ao carregar módulo {Nome}");
        }
        finally
        {
            _iniciado = true;
        }
    }

    /// <summary>
    /// Reloads the list of clients from the filtered sales and keeps the chosen client when it is
    /// still there, else takes the first one.
    /// </summary>
    public async Task Atualiza()
    {
        EstaProcessando = true;
        try
        {
            // A HashSet keeps the membership test constant time. Clients without any sale in the
            // filtered Vendas are left out of the list.
            var clientesComVendas = VirtualDatabase.Vendas.Select(venda => venda.ClienteID).ToHashSet();
            ListaClientes = VirtualDatabase.Clientes.Where(cliente => clientesComVendas.Contains(cliente.ID)).OrderBy(cliente => cliente.Nome).ToList();
            OnPropertyChanged(nameof(ListaClientes));

            // The field is assigned instead of the property, so the setter does not start its own
            // unawaited load alongside the awaited one below. If the remembered client was
            // filtered out, the alphabetically first client is taken. An empty list gives null,
            // and CarregaClienteAsync returns at once.
            _clienteSelecionado = ListaClientes.FirstOrDefault(cliente => cliente.ID == _clienteID) ?? ListaClientes.FirstOrDefault();
            _clienteID = _clienteSelecionado?.ID;
            OnPropertyChanged(nameof(ClienteSelecionado));

            await CarregaClienteAsync();
        }
        finally
        {
            // Resetting here clears the busy state even when the load throws.
            EstaProcessando = false;
        }
    }

    private async Task CarregaClienteAsync()
    {
        if (ClienteSelecionado is null) return;
        // The client is captured once, so every later await works on the same client even if the
        // selection changes meanwhile.
        var cliente = ClienteSelecionado;

        try
        {
            await Historico.AtualizaAsync(VirtualDatabase, cliente);
            // When the overview does not show the rating, the card is emptied instead of keeping
            // the previous client's rating.
            Avaliacoes = Historico.ExibeAvaliacao
                ? await AvaliacaoInteligenteService.GetAvaliacaoClienteAsync(Historico.AvaliacaoParams.VirtualDatabase, ConfiguracoesAtividade.GetFromPreferences(), Historico.AvaliacaoParams.Cliente.ID)
                : [];
        }
        catch (Exception ex)
        {
            Log.Error(ex, "[Clientes]: Erro ao carregar a visão geral do cliente {ClienteID}", cliente.ID);
        }

        // This is a separate try block, so an overview failure does not stop the most-bought and
        // recommendation tabs from loading.
        try
        {
            await MaisComprados.AtualizaAsync(VirtualDatabase, cliente);
            await CarregaRecomendacoesAsync(cliente);
        }
        catch (Exception ex)
        {
            Log.Error(ex, "[Clientes]: Erro ao carregar o cliente {ClienteID}", cliente.ID);
        }

        // The previous client's register data is cleared first; a client with a blank CNPJ keeps
        // it null.
        DadosReceita = null;
        if (string.IsNullOrWhiteSpace(cliente.CnpjTotal)) return;
        try
        {
            // A missing session token is sent as an empty string.
            var dadosReceita = await ReceitaServices.GetDadosReceita(cliente.CnpjTotal, SessionSettings.Token ?? "", new GetDadosReceitaOptions(), CancellationToken.None);
            // Another client may have been chosen while the lookup ran.
            if (ReferenceEquals(cliente, ClienteSelecionado))
                DadosReceita = dadosReceita;
        }
        catch (Exception ex)
        {
            Log.Error(ex, "[Clientes]: Erro ao consultar os dados da receita do cliente {ClienteID}", cliente.ID);
        }
    }

    /// <summary>
    /// Recomendacoes must be refreshed first, because the three lists are computed from its
    /// parameter objects.
    /// </summary>
    private async Task CarregaRecomendacoesAsync(Cliente cliente)
    {
        await Recomendacoes.AtualizaAsync(VirtualDatabase, cliente);
        ListaMaisPopulares = ProdutosRecomendadosListas.MaisPopulares(Recomendacoes.MaisPopulares);
        ListaMaiorSatisfacao = ProdutosRecomendadosListas.MaiorSatisfacao(Recomendacoes.MaiorSatisfacao);
        ListaNovosProdutos = ProdutosRecomendadosListas.NovosProdutos(Recomendacoes.NovosProdutos);
    }

    /// <summary>
    /// The recommendations read ExibirAdquiridos when they load, so a change reloads them.
    /// </summary>
    private async void ExibirAdquiridos_Click(object sender, RoutedEventArgs e)
    {
        if (ClienteSelecionado is null) return;
        try
        {
            await CarregaRecomendacoesAsync(ClienteSelecionado);
        }
        catch (Exception ex)
        {
            Log.Error(ex, "[Clientes]: Erro ao carregar as recomendações do cliente {ClienteID}", ClienteSelecionado.ID);
        }
    }

    private void Abas_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        // SelectionChanged is a routed event, so selections in grids or combo boxes inside the
        // tabs bubble up here; e.Source filters them out. Tabs whose Tag is not an eTipoAbaCliente
        // are not saved.
        if (!_iniciado || e.Source != Abas || Abas.SelectedItem is not TabItem { Tag: eTipoAbaCliente aba }) return;

        var preferencias = Preferencias.GetPreferencias();
        preferencias.Cliente_AbaInicial = aba;
        preferencias.Salvar();
    }

    /// <summary>
    /// This holds nothing to release.
    /// </summary>
    public void Dispose()
    {
    }

    private void OnPropertyChanged(string propertyName) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
}
