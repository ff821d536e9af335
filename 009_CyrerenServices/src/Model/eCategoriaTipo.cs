namespace Cyreren.Services.Model;

/// <summary>
/// X_TIPOS.Categoria: 0 sale, 1 sale line, 2 product, 3 client.
/// </summary>
public enum eCategoriaTipo
{
    Pedido,
    ItemDoPedido,
    Produto,
    Cliente
}
