/*
 * One row of a funnel list: an entity, its raw value, that value as display text and a percentage,
 * all fixed at construction.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Analise.Funil;

public class ItemListaFunil
{
    public Entidade Entidade { get; init; }
    public object? Valor { get; init; }
    public string ValorFormatado { get; init; }
    public float Percentual { get; init; }
    public ItemListaFunil(Entidade entidade, object? valor, string valorFormatado, float percentual)
    {
        Entidade = entidade;
        Valor = valor;
        ValorFormatado = valorFormatado;
        Percentual = percentual;
    }
}
