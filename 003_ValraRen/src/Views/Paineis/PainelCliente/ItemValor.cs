/*
 * Immutable row data: title, formatted value, value colour, optional image, optional order.
 */
using System.Windows.Media;

namespace ValraRen.Views.Paineis.PainelCliente;

public record ItemValor(
    string Titulo,
    string ValorFormatado,
    SolidColorBrush CorValor,
    ImageSource? Imagem,
    int? Ordem);
