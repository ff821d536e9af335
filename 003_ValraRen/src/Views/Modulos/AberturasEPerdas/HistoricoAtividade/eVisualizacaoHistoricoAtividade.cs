/*
 * Two views of activity history, with Cliente as the default 0 and Cidade as 1.
 */
namespace ValraRen.Views.Modulos.AberturasEPerdas.HistoricoAtividade
{
    public enum eVisualizacaoHistoricoAtividade
    {
        Cliente,
        Cidade,
    }
}
