/*
 * Four goal sections, with EmAndamento first as 0 and Antigas last as 3.
 */
namespace ValraRen.Views.Modulos.Acompanhamento.Metas
{
    public enum eTipoSecaoMeta
    {
        EmAndamento,
        FinalizadosRecentemente,
        Futuras,
        Antigas
    }
}
