/*
 * Groups sales, sale products and representatives with an end date; the three collections are
 * required, but the date is optional and stays default(DateOnly) if omitted.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.Status;

public class StatusParams
{
    public required List<Venda> Vendas { get; init; }
    public required List<VendaProduto>  VendasProdutos { get; init; }
    public required IEnumerable<Representante> Representantes { get; init; }
    public DateOnly DataSelecionadaFinal { get; init; }
}
