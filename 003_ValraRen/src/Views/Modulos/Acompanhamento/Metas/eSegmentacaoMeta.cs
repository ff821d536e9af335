/*
 * Values start at 1, so default(eSegmentacaoMeta), which is 0, matches no member.
 */
namespace ValraRen.Views.Modulos.Acompanhamento.Metas
{
    public enum eSegmentacaoMeta
    {
        Nenhuma = 1,
        PorFiltro = 2,
        PorUsuario = 3,
    }
}
