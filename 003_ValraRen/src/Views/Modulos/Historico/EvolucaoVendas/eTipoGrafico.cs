namespace ValraRen.Views.Modulos.Historico.EvolucaoVendas
{
    /// <summary>
    /// Total plots the raw values, Diferenca the change between periods, and Acumulado a running
    /// sum.
    /// </summary>
    public enum eTipoGrafico
    {
        Total,
        Diferenca,
        Acumulado
    }
}
