/*
 * Carries the two thresholds applied in the settings panel as event data, fixed at construction;
 * the panel raises it after both values pass validation and are saved.
 */
using System;

namespace ValraRen.Views.Modulos.Clientes.Comportamento.FrequenciaDeCompra.PainelConfigurarFrequencia
{
    /// <summary>
    /// The thresholds chosen in the buy-frequency settings panel.
    /// </summary>
    public class ConfiguracoesFrequenciaAlteradasEventArgs : EventArgs
    {
        public int MinimoDiasComCompras { get; }
        public decimal ValorMinimoDia { get; }

        public ConfiguracoesFrequenciaAlteradasEventArgs(int minimoDiasComCompras, decimal valorMinimoDia)
        {
            MinimoDiasComCompras = minimoDiasComCompras;
            ValorMinimoDia = valorMinimoDia;
        }
    }
}
