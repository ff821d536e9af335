/*
 * Pairs an Entidade with a raw value and its display text, and optionally with a percentage.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs.TipoHistorico;

public class EntidadeValor
{
    /// <summary>
    /// Percentual keeps its float default of 0 with this constructor, so it can't be told apart
    /// from a real zero share.
    /// </summary>
    public EntidadeValor(Entidade entidade, object valor, string valorFormatado)
    {
        Entidade = entidade;
        Valor = valor;
        ValorFormatado = valorFormatado;
    }

    public EntidadeValor(Entidade entidade, object valor, string valorFormatado, float percentual)
    {
        Entidade = entidade;
        Valor = valor;
        ValorFormatado = valorFormatado;
        Percentual = percentual;
    }

    public Entidade Entidade { get; set; }
    public object Valor { get; set; }
    public string ValorFormatado { get; set; }
    public float Percentual { get; set; }
}
