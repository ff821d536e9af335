/*
 * Holds one entity's detailed evolution for a timeline: its total value, its average value and a
 * value for each calendar period, all taken as given at construction and not recalculated.
 */
#region

using ValraRen.Storages;
using System.Collections.Generic;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;

#endregion

namespace ValraRen.Views.Modulos.Historico.LinhaDoTempo;

public class ElementoEvolucaoDetalhada(Entidade entidade, decimal valorTotal, decimal valorMedio, Dictionary<PeriodoCalendario, decimal> valores)
{
    public Entidade Entidade { get; set; } = entidade;
    public decimal ValorTotal { get; set; } = valorTotal;
    public decimal ValorMedio { get; set; } = valorMedio;
    public Dictionary<PeriodoCalendario, decimal> Valores { get; set; } = valores;
}
