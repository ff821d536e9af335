/*
 * Bundles a database, a client, and lists of sales and sale products; all four must be set in the
 * object initializer and cannot be reassigned afterwards.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.Avaliacao;

public class AvaliacaoParams
{
    public required Database VirtualDatabase  { get; init; }
    public required Cliente Cliente { get; init; }
    public required List<Venda> Vendas { get; init; }
    public required List<VendaProduto> VendasProdutos { get; init; }
}
