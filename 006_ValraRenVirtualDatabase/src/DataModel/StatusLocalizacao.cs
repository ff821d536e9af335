/*
 * Location search states numbered from 1; the unnumbered Geolocalizado follows
 * LimiteDiarioExcedido's 3, taking 4.
 */
namespace ValraRen.VirtualDatabase.DataModel
{
    public enum StatusLocalizacao
    {
        NaoPesquisado = 1,
        NaoEncontrado = 2,
        LimiteDiarioExcedido = 3,
        Geolocalizado
    }
}
