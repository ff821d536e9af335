/*
 * Location precision levels numbered from 1, so Exata is 1 and NaoLocalizada becomes 4; zero names
 * no member.
 */
namespace ValraRen.VirtualDatabase.DataModel
{
    public enum PrecisaoLocalizacao
    {
        Exata = 1,
        Aproximada,
        Cidade,
        NaoLocalizada
    }
}
