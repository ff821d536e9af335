/*
 * A holder for the selected date range and three chart value series: new, lost and recovered
 * clients.
 */
using LiveCharts;
using ValraRen.Views.Modulos.AberturasEPerdas.Dashboard;
using System;

namespace Views.Modulos.AberturasEPerdas.Dashboard.Visualizacoes.Cliente.MovimentacaoMediaMes
{
    public class MovimentacaoMediaMesParams
    {
        /// <summary>
        /// Nullable, so either end of the range may be left unselected.
        /// </summary>
        public DateOnly? DataInicialSelecionada { get; set; }
        public DateOnly? DataFinalSelecionada { get; set; }
        public ChartValues<GraficoItem> SeriesClientesNovos { get; set; }
        public ChartValues<GraficoItem> SeriesClientesPerdidos { get; set; }
        public ChartValues<GraficoItem> SeriesClientesRecuperados { get; set; }
    }
}
