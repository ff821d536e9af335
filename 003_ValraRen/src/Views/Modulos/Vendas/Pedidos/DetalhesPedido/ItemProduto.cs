namespace ValraRen.Views.Modulos.Vendas.Pedidos.DetalhesPedido;

/// <summary>
/// One product line of an order, as the order detail lists it.
/// </summary>
public class ItemProduto
{
    public string NomeProduto { get; init; }
    public string Observacoes { get; init; }
    public double Quantidade { get; init; }
    public decimal Valor { get; init; }
}
