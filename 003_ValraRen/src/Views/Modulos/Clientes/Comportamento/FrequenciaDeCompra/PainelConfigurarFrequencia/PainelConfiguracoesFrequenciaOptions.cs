namespace ValraRen.Views.Modulos.Clientes.Comportamento.FrequenciaDeCompra.PainelConfigurarFrequencia
{
    /// <summary>
    /// Starting values of the buy-frequency settings panel.
    /// </summary>
    public class PainelConfiguracoesFrequenciaOptions
    {
        public int NumeroMinimoDeDiasComComprasInicial { get; init; }
        public decimal ValorMinimoDiaInicial { get; init; }
    }
}
