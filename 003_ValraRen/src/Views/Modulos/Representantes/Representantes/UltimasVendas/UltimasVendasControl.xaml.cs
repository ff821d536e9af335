/*
 * Shows a representative's five most recent sales, built from the sales, sale products and clients
 * in the options it receives. Setting Options runs the static change callback, which starts the
 * instance method that rebuilds the list on a worker thread. Each list item, and the button for
 * all sales, raises AbrirRelatorio so the host can open the matching report.
 */
using PopupSelecao = ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Controls.TabelaInformacoes;
using ValraRen.Model;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas;
using ValraRen.Views.Modulos.Vendas.Pedidos;
using Cyreren.Helpers;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ValraRen.Views.Modulos.Representantes.Representantes.UltimasVendas;

/// <summary>
/// Interação lógica para UltimasVendasControl.xaml
/// </summary>
public partial class UltimasVendasControl : UserControl, INotifyPropertyChanged
{
    /// <summary>
    /// The change callback means each new Options value rebuilds the list; the default is null,
    /// which leaves the list empty.
    /// </summary>
    public static readonly DependencyProperty OptionsProperty =
        DependencyProperty.Register(nameof(Options), typeof(ControleOptions), typeof(UltimasVendasControl), new FrameworkPropertyMetadata(null, OnOptionsChanged));

    /// <summary>
    /// The returned Task is discarded, so the caller does not wait for the rebuild to finish.
    /// </summary>
    static void OnOptionsChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e) => (dependencyObject as UltimasVendasControl)?.OnOptionsChanged();

    public ControleOptions Options
    {
        get => (ControleOptions)GetValue(OptionsProperty);
        set => SetValue(OptionsProperty, value);
    }

    public List<ItemValor> UltimasVendas { get; private set; } = [];

    public event EventHandler<AbrirRelatorioEventArgs>? AbrirRelatorio;

    public event PropertyChangedEventHandler? PropertyChanged;

    public UltimasVendasControl()
    {
        InitializeComponent();
    }

    async Task OnOptionsChanged()
    {
        if (Options is null) return;

        var database = Options.Database;

        var vendas = Options.VendasDoRepresentante;
        var vendasProdutos = Options.VendasProdutosDoRepresentante;
        // Resources are read on the control's thread, before the list is built off it.
        var corDinheiro = (SolidColorBrush)FindResource("DinheiroPositivo");

        await Task.Run(() =>
        {
            // Both joins are inner joins, so a sale with no product rows or no matching client
            // drops out. Grouping by sale and client name gathers one sale's product rows
            // together.
            var joined = vendas.Join(vendasProdutos, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                .Join(database.TodosClientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
                .GroupBy(x => new { x.a.venda, NomeCliente = x.cliente.Nome }, x => x.a.vendaProduto);

            // Sales are ordered newest emission first. Valor is the sum over a sale's products:
            // rows of 10 and 15 give 25, formatted as currency in the current culture.
            var ultimasVendas = joined
                .OrderByDescending(g => g.Key.venda.Emissao)
                .Select(g => new { g.Key.venda, Valor = g.Sum(x => x.Valor), g.Key.NomeCliente });

            // The property is replaced on the worker thread and holds at most five entries. A zero
            // total shows an empty value, and only the first item gets EhPrimeiro.
            UltimasVendas = ultimasVendas
                .Take(5)
                .Select((x, i) => new ItemValor
                {
                    Titulo = x.NomeCliente,
                    ValorFormatado = x.Valor == 0 ? string.Empty : x.Valor.ToString("C"),
                    CorValor = corDinheiro,
                    ValorSecundarioFormatado = DateTimeHelpers.GetEllapsedTimeDescription(x.venda.Emissao, new()
                    {
                        NuncaExibirHoras = true
                    }),
                    EhPrimeiro = i == 0,
                    AcaoClick = () => AbrirRelatorio?.Invoke(this, new AbrirRelatorioEventArgs(eModulo.Pedidos, new ConfiguracoesPedidosView(x.venda.ID)))
                })
                .ToList();
        });
    }

    private void TodasVendas_Click(object sender, RoutedEventArgs e)
    {
        // Opens the sales report with Pedido as its selection type instead of a single sale.
        AbrirRelatorio?.Invoke(this, new AbrirRelatorioEventArgs(eModulo.RelatorioVendas, new ConfiguracoesRelatorioVendas(Views.Controls.PopupSelecao.eTipoSelecao.Pedido)));
    }
}
