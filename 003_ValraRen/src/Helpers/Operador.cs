namespace Cyreren.Helpers;

/// <summary>
/// Fluent arithmetic on a float: <c>Operador.Multiplicar(10).Dividir(3f).ToFloat()</c> starts from the
/// given value and applies each step in order.
/// </summary>
public readonly struct Operador
{
    private readonly float _valor;

    private Operador(float valor) => _valor = valor;

    public static Operador Multiplicar(float valor) => new(valor);

    public Operador Dividir(float divisor) => new(_valor / divisor);

    public float ToFloat() => _valor;
}
