/*
 * Five day-comparison kinds from DiaAnterior to AnoAnterior, numbered 0 to 4.
 */
namespace ValraRen.Views.Modulos.Acompanhamento.Dia.TipoComparacao
{
    public enum eTipoComparacaoDia
    {
        DiaAnterior,
        SemanaAnterior,
        QuatroSemanasAntes,
        MesAnterior,
        AnoAnterior
    }
}
