/*
 * Three display modes, with GraficoERelatorio as the default 0, then Grafico and Relatorio.
 */
using Cyreren.Helpers.Extensions;
using System.Windows;

namespace ValraRen.Views.Modulos.Desempenho.Ranking
{
    public enum eTipoExibicao
    {
        GraficoERelatorio,
        Grafico,
        Relatorio
    }
}
