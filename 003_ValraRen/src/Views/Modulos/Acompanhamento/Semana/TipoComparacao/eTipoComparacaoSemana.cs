/*
 * Three week-comparison kinds, with SemanaAnterior as the default 0.
 */
namespace ValraRen.Views.Modulos.Acompanhamento.Semana.TipoComparacao
{
    public enum eTipoComparacaoSemana
    {
        SemanaAnterior,
        QuatroSemanasAntes,
        AnoAnterior,
    }
}
