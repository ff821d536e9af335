/*
 * A settable name and value pair, both held as strings.
 */
namespace ValraRen.Model;

public interface IPropriedade
{
    public string Nome { get; set; }
    public string Valor { get; set; }
}
