/*
 * Three loyalty states, with Fidelizado as the default 0 and Novo as 2.
 */
using Cyreren.Helpers.Extensions;

namespace Views.Modulos.AberturasEPerdas.TotalAberturas
{
    public enum Fidelizacao
    {
        Fidelizado,
        NaoFidelizado,
        Novo
    }

}
