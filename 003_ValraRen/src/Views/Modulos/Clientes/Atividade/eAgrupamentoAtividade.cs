/*
 * Two grouping modes, with ExibirTodos as the default 0 and AgrupadoPorAtividade as 1.
 */
namespace ValraRen.Views.Modulos.Clientes.Atividade
{
    public enum eAgrupamentoAtividade
    {
        ExibirTodos,
        AgrupadoPorAtividade
    }

}
