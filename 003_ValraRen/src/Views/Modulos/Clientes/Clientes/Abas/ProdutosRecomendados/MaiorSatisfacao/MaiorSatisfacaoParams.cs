using ValraRen.VirtualDatabase.DataModel;

namespace Views.Modulos.Clientes.Clientes.Abas.ProdutosRecomendados.MaiorSatisfacao;

/// <summary>
/// Inputs for the best-satisfaction recommendations: the same sales of the customer's state as the
/// other recommendation lists.
/// </summary>
public class MaiorSatisfacaoParams
{
    public required Database VirtualDatabase { get; init; }
    public required List<Venda> VendasEstado { get; init; }
    public required List<VendaProduto> VendasProdutosEstado { get; init; }
    /// <summary>
    /// Products the customer already bought.
    /// </summary>
    public required int[] ProdutosComprados { get; init; }
    public required bool ExibirAdquiridos { get; init; }
    public required string NomeCliente { get; init; }
}
