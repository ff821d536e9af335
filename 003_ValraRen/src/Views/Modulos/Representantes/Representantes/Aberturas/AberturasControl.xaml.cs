/*
 * A WPF control that loads the clients one representative opened in the database's selected period
 * and exposes figures for binding: their count, a retention rate and the five most recent
 * openings. Setting the Options dependency property starts loading through OnOptionsChanged, which
 * raises Carregando for the duration so SemResultado reads false while work is pending. The IDs of
 * the opened clients are kept in _clientesAbertosID, so a later click can turn them into client
 * filters and raise AdicionarAba with a sales report page.
 */
using PopupSelecao = ValraRen.Views.Controls.PopupSelecao;
#nullable enable
using ValraRen.Model.Elemento;
using ValraRen.VirtualDatabase.DataModel;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using Cyreren.Helpers;
using System.Windows.Media;
using ValraRen.Controls.TabelaInformacoes;
using ValraRen.Model;
using ValraRen.Views.Controls;
using ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas;
using ValraRen.Views.Pagina;
using Cyreren.Services.Model;
using Filtro = Cyreren.Services.Model.Filtro;
using Cliente = ValraRen.VirtualDatabase.DataModel.Cliente;
using Representante = ValraRen.Model.Elemento.Representante;

namespace ValraRen.Views.Modulos.Representantes.Representantes.Aberturas;

public partial class AberturasControl : INotifyPropertyChanged
{
    /// <summary>
    /// The default is null, and the instance handler returns at once on null, so nothing loads
    /// until a value is assigned.
    /// </summary>
    public static readonly DependencyProperty OptionsProperty = DependencyProperty.Register(nameof(Options), typeof(ControleOptions), typeof(AberturasControl), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnOptionsChanged));

    /// <summary>
    /// Empty until the first load completes, so a click before then joins against no IDs.
    /// </summary>
    private int[] _clientesAbertosID = [];
    
    public ControleOptions? Options
    {
        get => (ControleOptions?)GetValue(OptionsProperty);
        set => SetValue(OptionsProperty, value);
    }

    /// <summary>
    /// The static callback only forwards to the instance method; the returned Task is not awaited,
    /// so the property change returns before loading finishes.
    /// </summary>
    private static void OnOptionsChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        (dependencyObject as AberturasControl)?.OnOptionsChanged();
    }

    public List<ItemValor> UltimosClientesAbertos
    {
        get => field;
        private set
        {
            if (Equals(field, value))
                return;

            field = value;
            OnPropertyChanged(nameof(UltimosClientesAbertos));
        }
    } = [];

    public int ClientesAbertos
    {
        get;
        private set
        {
            if (field == value)
                return;

            field = value;
            // SemResultado is derived from this value, so its change is announced too.
            OnPropertyChanged(nameof(SemResultado));
            OnPropertyChanged(nameof(ClientesAbertos));
        }
    }

    public float TaxaDeRetencao
    {
        get;
        private set
        {
            if (field == value)
                return;

            field = value;
            OnPropertyChanged(nameof(TaxaDeRetencao));
        }
    }

    public bool Carregando
    {
        get;
        private set
        {
            if (field == value)
                return;

            field = value;
            // SemResultado also depends on Carregando, so both notifications are needed for
            // bindings to refresh.
            OnPropertyChanged(nameof(SemResultado));
            OnPropertyChanged(nameof(Carregando));
        }
    }

    /// <summary>
    /// For example, after a load that finds zero clients, Carregando is false and the count is 0,
    /// so this is true; during any load it is false.
    /// </summary>
    public bool SemResultado => !Carregando && ClientesAbertos == 0;

    public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;

    public event PropertyChangedEventHandler? PropertyChanged;

    private void OnPropertyChanged(string propertyName) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    
    public AberturasControl()
    {
        InitializeComponent();
    }

    private async Task OnOptionsChanged()
    {
        if (Options == null)
            return;

        Carregando = true;
        try
        {
            var clientesAbertos = await GetClientesAbertos(Options.RepresentanteID);
            
            ClientesAbertos = clientesAbertos.Count;
            TaxaDeRetencao = GetTaxaRetencao(clientesAbertos.Select(x => x.Item1), Options.Database);

            var corTexto = (SolidColorBrush)FindResource("Texto");

            _clientesAbertosID = clientesAbertos.Select(x => x.Item1.ID).ToArray();

            // Sorts by last positive day, newest first, keeps at most five, and flags only the
            // first item through ehPrimeiro.
            UltimosClientesAbertos = clientesAbertos.OrderByDescending(x => x.Item2).Take(5).Select((x, i) => new ItemValor(x.Item1.Nome, DateTimeHelpers.GetEllapsedTimeDescription(x.Item2, new DateTimeHelpers.GetEllapsedTimeDescriptionOptions { NuncaExibirHoras = true }), corTexto, null, ehPrimeiro: i == 0)).ToList();
        }
        finally
        {
            // Runs even when fetching throws, so the loading flag never stays set.
            Carregando = false;
        }
    }

    private static float GetTaxaRetencao(IEnumerable<Cliente> clientesAbertos, Database database)
    {
        var totalClientesAbertos = clientesAbertos.Count();
        if (totalClientesAbertos == 0)
            return 0;

        // Counts opened clients whose sales fall on more than one distinct emission date; clients
        // with no sales drop out of the join and do not count.
        var quantidadeRetencoes = (from clienteBanco in database.TodosClientes join clienteRepresentante in clientesAbertos on clienteBanco.ID equals clienteRepresentante.ID join venda in database.TodasVendas on clienteBanco.ID equals venda.ClienteID group venda.Emissao by clienteBanco into g select new { cliente = g.Key, Dias = g.Distinct().Count() } into g where g.Dias > 1 select g).Count();

        // For example, 4 opened clients with one of them selling on two different dates gives 1 /
        // 4 = 0.25.
        return Convert.ToSingle(quantidadeRetencoes) / totalClientesAbertos;
    }

    private async Task<List<(Cliente, DateOnly UltimoDiaPositivado)>> GetClientesAbertos(int representanteID)
    {
        if (Options == null)
            return [];
        
        // Fetches openings for every representative in the selected period, then keeps only the
        // requested one.
        var clientesAbertosPorRepresentante = await AberturaClientesServices.GetClientesAbertosPorElemento(new Representante(Options.Database), Options.Database, Options.Database.PeriodoSelecionado);
        
        // When no key matches, the default pair's Value is null, and the result falls back to an
        // empty list.
        return clientesAbertosPorRepresentante.FirstOrDefault(x => x.Key.ID == representanteID).Value ?? [];
    }
    
    private void TodosClientes_Click(object sender, RoutedEventArgs e)
    {
        if (AdicionarAba == null || Options == null || ClientesAbertos == 0)
            return;

        // Keeps the current filters except representative and client ones, which are replaced by
        // one client filter per opened client.
        var filtros = Options.Database.Filtros.Where(x => x.Tipo is not eTipo.Representante and not eTipo.Cliente).ToList();
        
        var clientesAberto = Options.Database.TodosClientes.Join(_clientesAbertosID, cliente => cliente.ID, clienteID => clienteID, (cliente, clienteID) => new Filtro(eTipo.Cliente, cliente.ID, cliente.Nome));
        filtros.AddRange(clientesAberto);

        var paginaView = new PaginaView(eModulo.RelatorioVendas, new ConfiguracoesRelatorioVendas(PopupSelecao.eTipoSelecao.Cliente), filtros, Options.Database.GetPeriodoSelecionado());
        
        AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(paginaView));
    }
}
