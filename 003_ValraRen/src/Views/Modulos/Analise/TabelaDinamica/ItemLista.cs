/*
 * Describes one list entry that pairs an entity with its raw value, formatted text, percentage and
 * position.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Analise.TabelaDinamica;

public class ItemLista
{
    public Entidade Entidade { get; set; }
    public object Valor { get; set; }
    public string ValorFormatado { get; set; }
    public float Percentual { get; set; }
    public int Posicao { get; set; }

    /// <summary>
    /// Assigns each argument to its matching property without checks, so null values or
    /// out-of-range numbers are kept as given.
    /// </summary>
    public ItemLista(Entidade entidade, object valor, string valorFormatado, float percentual, int posicao)
    {
        Entidade = entidade;
        Valor = valor;
        ValorFormatado = valorFormatado;
        Percentual = percentual;
        Posicao = posicao;
    }
}
