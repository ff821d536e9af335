/*
 * Two display styles, with Padrao as value 0 and so the default.
 */
namespace ValraRen.Views.Controls.TagAtividade
{
    public enum eEstiloAtividadeControl
    {
        Padrao,
        CompletoSemFundo,
    }

}
