namespace ValraRen.Model;

/// <summary>
/// A name and value pair of the configuration.
/// </summary>
public class Propriedade(string nome, string valor) : IPropriedade
{
    public string Nome { get; set; } = nome;
    public string Valor { get; set; } = valor;
}
