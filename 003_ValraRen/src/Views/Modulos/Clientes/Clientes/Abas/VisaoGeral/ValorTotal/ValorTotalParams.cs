using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.ValorTotal;

/// <summary>
/// What the overview's value card shows: the client's total in the selected period, its sales and
/// the date of its first order.
/// </summary>
public class ValorTotalParams
{
    public required decimal ValorTotal { get; init; }
    public required List<Venda> Vendas { get; init; }
    public required List<VendaProduto> VendasProdutos { get; init; }
    public required DateOnly DataPrimeiroPedidoCliente { get; init; }
}
