/*
 * Bundles a database, two lists, an int array, a flag and a string into one object whose
 * properties must all be set in its initializer.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace Views.Modulos.Clientes.Clientes.Abas.ProdutosRecomendados.MaisPopulares;
public class MaisPopularesParams
{
    public required Database VirtualDatabase { get; init; }
    /// <summary>
    /// Init only blocks replacing the list itself; its items can still be added or removed
    /// afterward.
    /// </summary>
    public required List<Venda> VendasEstado { get; init; }
    public required List<VendaProduto> VendasProdutosEstado { get; init; }
    public required int[] ProdutosComprados { get; init; }
    public required bool ExibirAdquiridos { get; init; }
    public required string NomeCliente {get; init;}
}
