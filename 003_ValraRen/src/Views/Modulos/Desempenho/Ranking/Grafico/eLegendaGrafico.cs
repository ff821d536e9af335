/*
 * Three legend modes, with Total as the default 0 and SemLegenda as 2.
 */
namespace ValraRen.Views.Modulos.Desempenho.Ranking.Grafico
{
    public enum eLegendaGrafico{
        Total,
        Percentual,
        SemLegenda
    }
}
