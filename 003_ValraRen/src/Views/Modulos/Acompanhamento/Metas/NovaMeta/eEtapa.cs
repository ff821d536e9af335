
/*
 * Eleven wizard steps from Objetivo to Conclusao, numbered 0 to 10 in declaration order, so
 * inserting a member shifts every later value.
 */
namespace ValraRen.Views.Modulos.Acompanhamento.Metas.NovaMeta
{
    public enum eEtapa
    {
        Objetivo,
        Periodo,
        Visibilidade,
        Segmentacao,
        TipoFiltro,
        ValoresFiltros,
        ValoresUsuarios,
        Valor,
        Aberturas,
        Nome,
        Conclusao
    }
}
