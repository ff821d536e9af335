/*
 * Two display filters, with EmAndamento as the default 0 and Todas as 1.
 */
namespace ValraRen.Views.Modulos.Acompanhamento.Metas
{
    public enum eExibirMeta
    {
        EmAndamento,
        Todas,
    }
}
