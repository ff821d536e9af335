namespace ValraRen.Views.Modulos.Historico.EvolucaoVendas
{
    /// <summary>
    /// Total plots the raw values, Diferenca the change between periods, and Acumulado a running
    /// sum. Colorido keeps the series' own colours on the columns.
    /// </summary>
    public enum eTipoGrafico
    {
        Total,
        Diferenca,
        Acumulado,
        Colorido
    }
}
