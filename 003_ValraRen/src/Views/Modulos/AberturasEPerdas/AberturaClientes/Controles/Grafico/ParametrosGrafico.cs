/*
 * Bundles the chart's inputs into one init-only object: the per-period openings, the period
 * selection type, the virtual database and every period.
 */
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.Historico.EvolucaoVendas;
using Cyreren.Helpers.Datas;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes.Controles.Grafico;

public class ParametrosGrafico
{
    /// <summary>
    /// Empty collection defaults keep an unset list or array from being null.
    /// </summary>
    public List<EntidadePeriodoAberturas> Aberturas { get; init; } = [];
    public eTipoSelecao TipoPeriodo { get; init; }
    public Database VirtualDatabase { get; init; }
    public Periodo[] TodosOsPeriodos { get; init; } = [];
}
