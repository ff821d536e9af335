namespace ValraRen.Views.Modulos.Desempenho.Ranking.Grafico
{
    /// <summary>
    /// Struct para destaque no grafico xAxis
    /// </summary>
    public struct LegendaGrafico
    {
        /// <summary>
        /// Highlight kind for this legend entry; the eLegendaGrafico values are defined elsewhere.
        /// </summary>
        public eLegendaGrafico Legenda { get; set; }

        public string Texto { get; set; }
    }

    /// <summary>
    /// Struct para itens do top no grafico Barra
    /// </summary>
    public struct TopItem
    {
        /// <summary>
        /// Count of items the top list shows.
        /// </summary>
        public int Quantidade { get; set; }

        public string Texto { get; set; }
    }
}
