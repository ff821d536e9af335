using Cyreren.Helpers.Datas;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes;

/// <summary>
/// Number of customers opened for one entity in one period (AberturaClientesServices.GetHistoricoDeAberturasPorElemento).
/// </summary>
public record EntidadePeriodoAberturas(Entidade Entidade, Periodo Periodo, int Aberturas);
