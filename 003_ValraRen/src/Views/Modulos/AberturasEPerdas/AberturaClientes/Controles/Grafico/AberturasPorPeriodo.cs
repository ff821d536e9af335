/*
 * Pairs one Periodo with its count of Aberturas; both values are fixed once initialized.
 */
using Cyreren.Helpers.Datas;

namespace ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes.Controles.Grafico;

struct AberturasPorPeriodo
{
    public Periodo Periodo { get; init; }
    public int Aberturas { get; init; }
}
