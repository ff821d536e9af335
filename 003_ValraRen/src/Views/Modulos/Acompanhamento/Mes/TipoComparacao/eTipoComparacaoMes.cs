/*
 * Four month-comparison kinds in complete and partial variants, numbered 0 to 3.
 */
namespace ValraRen.Views.Modulos.Acompanhamento.Mes.TipoComparacao
{
    public enum eTipoComparacaoMes
    {
        MesAnteriorCompleto,
        MesAnteriorParcial,
        AnoAnteriorCompleto,
        AnoAnteriorParcial,
    }
}
