/*
 * Enumerations for how precise a location is and for the status of its geolocation lookup.
 */
namespace Cyreren.Integrador.DataModel;

public enum ePrecisaoLocalizacao
{
    Exata=1,
    Aproximada=2, 
    Cidade=3,
    NaoLocalizada=4
}

public enum eStatusLocalizacao
{
    NaoPesquisado=1,
    NaoEncontrado=2, 
    LimiteExcedido=3,
    Geolocalizado=4
}
