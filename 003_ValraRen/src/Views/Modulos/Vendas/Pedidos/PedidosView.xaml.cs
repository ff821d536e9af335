/*
 * Lists the sales of the loaded in-memory database as order rows, newest emission first, and hands
 * the selected row's ID and the database to the detail control. On load, Atualiza builds per-sale
 * item totals and client and representative name lookups on the thread pool, then assembles the
 * rows. It selects the opening order once, or otherwise the first row. EstaProcessando stays true
 * while the rows are built. The detail control's tab requests are re-raised as this module's
 * AdicionarAba.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Serilog;
using ValraRen.Model;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Modulos.Vendas.Pedidos.DetalhesPedido;

namespace ValraRen.Views.Modulos.Vendas.Pedidos;

/// <summary>
/// The orders of the selected period and filters, newest first; the selected order is shown by
/// DetalhesPedidoView. A ConfiguracoesPedidosView opens the screen on its order.
/// </summary>
public partial class PedidosView : UserControl, IModulo, INotifyPropertyChanged
{
    /// <summary>One row of the order list.</summary>
    public record LinhaPedido(int ID, string Nota, DateOnly Emissao, string Cliente, string Representante, decimal Valor);

    private readonly Database _virtualDatabase;
    /// <summary>
    /// Null when the module was opened without settings or with settings of another type, because
    /// the as cast yields null.
    /// </summary>
    private int? _pedidoInicial;

    private List<LinhaPedido> _pedidos = [];
    public List<LinhaPedido> Pedidos
    {
        get => _pedidos;
        // A new list is assigned on each refresh instead of being changed in place, so raising
        // PropertyChanged here is what makes the grid rebind.
        private set { _pedidos = value; OnPropertyChanged(nameof(Pedidos)); }
    }

    public PedidosView(Database virtualDatabase, IConfiguracoesModulo? configuracoes)
    {
        _virtualDatabase = virtualDatabase;
        _pedidoInicial = (configuracoes as ConfiguracoesPedidosView)?.PedidoID;
        InitializeComponent();
        TelemetriaStorage.RegistrarEvento("Pedidos");
    }

    public eModulo TipoModulo => eModulo.Pedidos;
    public string Nome => "Pedidos";
    public ImageSource? Icone => TryFindResource("IconeModuloPedidos") as ImageSource;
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

    /// <summary>
    /// Errors are logged and sent to telemetry but not rethrown, and the previous list stays on
    /// screen.
    /// </summary>
    private async void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
        try
        {
            await Atualiza();
        }
        catch (Exception ex)
        {
            Log.Error(ex, "Erro ao carregar os pedidos");
            TelemetriaStorage.RegistrarErro("Pedidos: " + ex.Message);
        }
    }

    public async Task Atualiza()
    {
        // This is cleared in finally, so a failing query cannot leave the busy state on.
        EstaProcessando = true;
        try
        {
            Pedidos = await Task.Run(() =>
            {
                // Sums the item values per sale ID. For example, sale 7 with items of 10.50 and
                // 4.50 maps to 15.00. A sale with no items is absent here, so its row gets the
                // default of 0.
                var valores = _virtualDatabase.VendasProduto
                    .GroupBy(item => item.VendaID)
                    .ToDictionary(grupo => grupo.Key, grupo => grupo.Sum(item => item.Valor));
                // ToDictionary throws on a repeated ID. A sale whose client or representative is
                // missing gets an empty name.
                var clientes = _virtualDatabase.Clientes.ToDictionary(cliente => cliente.ID, cliente => cliente.Nome);
                var representantes = _virtualDatabase.Representantes.ToDictionary(representante => representante.ID, representante => representante.Nome);

                // OrderByDescending is stable, so sales with the same emission date keep their
                // database order.
                return _virtualDatabase.Vendas
                    .OrderByDescending(venda => venda.Emissao)
                    .Select(venda => new LinhaPedido(
                        venda.ID,
                        venda.Nota,
                        venda.Emissao,
                        clientes.GetValueOrDefault(venda.ClienteID, ""),
                        representantes.GetValueOrDefault(venda.RepresentanteID, ""),
                        valores.GetValueOrDefault(venda.ID)))
                    .ToList();
            });

            // The order the screen was opened on is selected once; later refreshes keep the
            // user's choice.
            var selecionado = _pedidoInicial is int id ? Pedidos.FirstOrDefault(pedido => pedido.ID == id) : null;
            _pedidoInicial = null;
            // If the opening ID is not among the rows, the newest order is selected instead. With
            // no rows, the selection is null.
            dataGrid.SelectedItem = selecionado ?? Pedidos.FirstOrDefault();
        }
        finally
        {
            EstaProcessando = false;
        }
    }

    private void DataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        // A null selection, as with an empty list, leaves the detail showing its last order.
        if (dataGrid.SelectedItem is LinhaPedido pedido)
            Detalhes.DetalhesPedidoParams = new DetalhesPedidoParams { PedidoID = pedido.ID, Database = _virtualDatabase };
    }

    /// <summary>
    /// The event is re-raised with this module as the sender, so the host sees it as coming from
    /// the module.
    /// </summary>
    private void Detalhes_AdicionarAba(object? sender, AdicionarAbaEventArgs e) => AdicionarAba?.Invoke(this, e);

    public void Dispose() { }

    private void OnPropertyChanged(string nome) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nome));
}
