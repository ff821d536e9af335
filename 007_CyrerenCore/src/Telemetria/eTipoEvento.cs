/*
 * Telemetry event kinds with explicit codes 0 to 3; Abertura is the default value.
 */
namespace Cyreren.Core.Telemetria {
    public enum eTipoEvento { Abertura = 0, Encerramento = 1, Evento = 2, Erro = 3 }
}
