/*
 * Four goal states from NaoIniciada to NaoAlcancada, numbered 0 to 3.
 */
namespace ValraRen.Views.Modulos.Acompanhamento.Metas
{
    public enum eStatusMeta
    {
        NaoIniciada,
        EmAndamento,
        Atingida,
        NaoAlcancada
    }
}
