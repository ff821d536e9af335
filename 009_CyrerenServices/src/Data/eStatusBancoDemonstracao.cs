namespace Cyreren.Services.Data;

/// <summary>
/// Result of DatabaseServices.ValidaBancoDemonstracao. The second names are the ones the loader
/// tests; both a tampered (wrong row count) and an unreadable file stop the demonstration.
/// </summary>
public enum eStatusBancoDemonstracao
{
    Valido = 0,

    NaoEncontrado = 1,
    BancoNaoEncontrado = NaoEncontrado,

    Adulterado = 2,
    BancoVazio = Adulterado,

    Corrompido = 3,
    BancoInvalido = Corrompido
}
