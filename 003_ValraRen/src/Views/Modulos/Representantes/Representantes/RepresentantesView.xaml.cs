/*
 * Lists the representatives with sales in the current data, picks one, and builds the
 * ControleOptions that the cards read from that representative's sales and product lines. Atualiza
 * fills the list and sets the selection. The selection handler then does the loading and stores
 * the choice, so the first load and a later pick by the user go through the same path. SemVendas
 * and Options together tell the view whether there is anything to show.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Cyreren.Services.Model;
using Serilog;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Pagina;
using Representante = ValraRen.VirtualDatabase.DataModel.Representante;

namespace ValraRen.Views.Modulos.Representantes.Representantes;

/// <summary>
/// One representative's screen: the cards of Representantes/Representantes over that
/// representative's sales in the selected period and filters. The representative comes from a
/// ConfiguracoesRepresentantesView, else the last one chosen, else the first with sales. A card's
/// report opens in a new tab filtered on the representative.
/// </summary>
public partial class RepresentantesView : UserControl, IModulo, INotifyPropertyChanged
{
    private readonly Database _virtualDatabase;
    /// <summary>
    /// This is the representative to select on the next Atualiza. It is updated whenever the
    /// selection changes, so a refresh keeps the user's choice.
    /// </summary>
    private int? _representanteID;

    public List<Representante> ListaRepresentantes { get; private set; } = [];

    private ControleOptions? _options;
    public ControleOptions? Options
    {
        get => _options;
        private set { _options = value; OnPropertyChanged(nameof(Options)); }
    }

    private bool _semVendas;
    public bool SemVendas
    {
        get => _semVendas;
        private set { _semVendas = value; OnPropertyChanged(nameof(SemVendas)); }
    }

    public RepresentantesView(Database virtualDatabase, IConfiguracoesModulo? configuracoes)
    {
        _virtualDatabase = virtualDatabase;
        // The configuration takes precedence over the saved preference. A preference that does not
        // parse as an int leaves no choice, and Atualiza then takes the first representative in
        // the list.
        _representanteID = (configuracoes as ConfiguracoesRepresentantesView)?.RepresentanteID
            ?? (int.TryParse(Preferencias.GetPreferencias().Representantes_UltimoRepresentanteSelecionado, out var ultimo) ? ultimo : null);
        InitializeComponent();
        TelemetriaStorage.RegistrarEvento("Representantes");
    }

    public eModulo TipoModulo => eModulo.Representantes;
    public string Nome => "Representantes";
    public ImageSource? Icone => TryFindResource("IconeMenuRepresentantes") as ImageSource;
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
            await Atualiza();
        }
        catch (Exception ex)
        {
            Log.Error(ex, "Erro ao carregar o representante");
            TelemetriaStorage.RegistrarErro("Representantes: " + ex.Message);
        }
    }

    public Task Atualiza()
    {
        EstaProcessando = true;
        try
        {
            // Only representatives that appear in Vendas are listed, sorted by name; one with no
            // sales in the current data does not appear.
            var comVendas = _virtualDatabase.Vendas.Select(venda => venda.RepresentanteID).ToHashSet();
            ListaRepresentantes = _virtualDatabase.Representantes.Where(r => comVendas.Contains(r.ID)).OrderBy(r => r.Nome).ToList();
            // The property's setter does not raise a notification, so the change is raised here.
            OnPropertyChanged(nameof(ListaRepresentantes));

            // A stored ID that is not in the new list falls back to the first representative, for
            // example when that representative has no sales in the current data.
            var selecionado = ListaRepresentantes.FirstOrDefault(r => r.ID == _representanteID) ?? ListaRepresentantes.FirstOrDefault();
            // Selecting raises Representantes_SelectionChanged, which loads the cards.
            Representantes.SelectedItem = null;
            // Clearing the selection first makes this assignment a change even when the same
            // representative is chosen again, so the cards are rebuilt for new data. The handler
            // ignores the null pass.
            Representantes.SelectedItem = selecionado;
            // When there is nobody to select, no handler call reaches the cards, so the empty
            // state is set here.
            if (selecionado == null)
            {
                Options = null;
                SemVendas = true;
            }
        }
        finally
        {
            EstaProcessando = false;
        }
        // All the work is synchronous; the completed task lets the Loaded handler await it.
        return Task.CompletedTask;
    }

    private void Representantes_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        if (Representantes.SelectedItem is not Representante representante)
            return;

        _representanteID = representante.ID;
        // The preference holds the ID as a string, which the constructor reads back.
        Preferencias.GetPreferencias().Representantes_UltimoRepresentanteSelecionado = representante.ID.ToString();

        var vendas = _virtualDatabase.Vendas.Where(venda => venda.RepresentanteID == representante.ID).ToList();
        var ids = vendas.Select(venda => venda.ID).ToHashSet();
        SemVendas = vendas.Count == 0;
        // The cards read the first and last sale, so they are only given a representative with sales.
        Options = SemVendas ? null : new ControleOptions
        {
            Database = _virtualDatabase,
            RepresentanteID = representante.ID,
            VendasDoRepresentante = vendas,
            VendasProdutosDoRepresentante = _virtualDatabase.VendasProduto.Where(item => ids.Contains(item.VendaID)).ToList()
        };
    }

    /// <summary>
    /// Opens the report a card asks for in a new tab, its filters narrowed to the representative.
    /// </summary>
    private void Controle_AbrirRelatorio(object? sender, AbrirRelatorioEventArgs e)
    {
        if (Representantes.SelectedItem is not Representante representante)
            return;

        // Any representative filter already in place is removed first, so the tab is narrowed to
        // this representative alone.
        var filtros = _virtualDatabase.Filtros.Where(filtro => filtro.Tipo != eTipo.Representante).ToList();
        filtros.Add(new Filtro(eTipo.Representante, representante.ID, representante.Nome));
        var pagina = new PaginaView(e.Modulo, e.Configuracoes, filtros, _virtualDatabase.PeriodoSelecionado.Clone());
        AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(pagina));
    }

    /// <summary>
    /// Tabs that the cards ask for are passed on with this view as the sender.
    /// </summary>
    private void Aberturas_AdicionarAba(object? sender, AdicionarAbaEventArgs e) => AdicionarAba?.Invoke(this, e);

    public void Dispose() { }

    private void OnPropertyChanged(string nome) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nome));
}
