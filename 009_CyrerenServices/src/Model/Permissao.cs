/*
 * A type and text value pair, set only at initialization; Valor defaults to empty.
 */
namespace Cyreren.Services.Model;

public class Permissao
{
    public eTipo Tipo { get; init; }

    public string Valor { get; init; } = "";
}
