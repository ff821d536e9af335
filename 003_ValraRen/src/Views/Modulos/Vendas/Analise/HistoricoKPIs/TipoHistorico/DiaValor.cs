/*
 * Pairs a calendar day with an untyped value; DiaEvolucao reads both to build daily evolution
 * rows.
 */
namespace ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs.TipoHistorico;

public class DiaValor
{
    public DiaValor(DateOnly dia, object valor)
    {
        Dia = dia;
        Valor = valor;
    }

    public DateOnly Dia { get; set; }
    public object Valor { get; set; }
}
