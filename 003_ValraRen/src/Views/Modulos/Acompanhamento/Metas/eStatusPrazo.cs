/*
 * Three deadline states from NaoIniciado to Finalizado, numbered 0 to 2.
 */
namespace ValraRen.Views.Modulos.Acompanhamento.Metas
{
    public enum eStatusPrazo
    {
        NaoIniciado,
        EmAndamento,
        Finalizado
    }
}
