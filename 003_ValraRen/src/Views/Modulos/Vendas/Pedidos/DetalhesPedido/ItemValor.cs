/*
 * Immutable record pairing a title with a value, held both as formatted text and as a raw number,
 * plus a WPF brush, an image, a first-item flag and an optional order.
 */
namespace ValraRen.Views.Modulos.Vendas.Pedidos.DetalhesPedido;

/// <summary>
/// As a positional record, equality compares all seven values; Ordem may be null.
/// </summary>
public record ItemValor( string Titulo,
                         string ValorFormatado,
                         double Valor,
                         System.Windows.Media.SolidColorBrush CorValor,
                         System.Windows.Media.ImageSource Imagem,
                         bool EhPrimeiro,
                         int? Ordem ); 
