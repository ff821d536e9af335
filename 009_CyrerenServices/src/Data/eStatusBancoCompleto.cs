namespace Cyreren.Services.Data;

/// <summary>
/// Result of DatabaseServices.ValidaBancoCompleto. The second names are the ones the loader tests:
/// a missing file is reported as access denied, a file that cannot be read as invalid. Desatualizado
/// is left for MigraVersaoBanco to upgrade.
/// </summary>
public enum eStatusBancoCompleto
{
    Valido = 0,
    BancoEncontradoEValidoEDaLicenca = Valido,

    NaoEncontrado = 1,
    BancoAcessoNegado = NaoEncontrado,

    Desatualizado = 2,

    Corrompido = 3,
    BancoInvalido = Corrompido,

    /// <summary>Older than any version the migration can upgrade.</summary>
    VersaoAntigaIncompativel = 4
}
