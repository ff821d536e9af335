/*
 * Bundles a report's inputs into one object whose properties can only be set during
 * initialization, so the parameters cannot change after construction.
 */
using System.Collections.Generic;
using Cyreren.Helpers.Datas;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Model.Elemento;
using ValraRen.Views.Modulos.Historico.EvolucaoVendas;

namespace ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes.Controles.Relatorio;

public class ParametrosRelatorio
{
    public List<EntidadePeriodoAberturas> Aberturas { get; init; } = new List<EntidadePeriodoAberturas>();
    public bool PermiteCompartihar { get; init; }
    public Periodo[] TodosOsPeriodos { get; init; } = System.Array.Empty<Periodo>();
    public Database? VirtualDatabase { get; init; }
    public IElementoFiltro? ElementoSelecao { get; init; }
}
