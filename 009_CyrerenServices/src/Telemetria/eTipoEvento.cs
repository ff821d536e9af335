/*
 * Event kinds numbered explicitly, from Abertura 0 to Erro 3.
 */
namespace Cyreren.Services.Telemetria;

public enum eTipoEvento
{
    Abertura = 0,
    Encerramento = 1,
    Evento = 2,
    Erro = 3
}
