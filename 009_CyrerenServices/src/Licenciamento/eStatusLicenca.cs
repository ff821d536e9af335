using System.ComponentModel;

namespace Cyreren.Services.Licenciamento;

/// <summary>
/// Licence states: Licenca returns Validado, Demonstracao or LicencaBloqueada (the numbers of
/// Cyreren.Core's eStatusLicenca); the screens test Valida and Invalida, which are the same values.
/// </summary>
public enum eStatusLicenca
{
    [Description("Completa")]
    Validado = 0,
    Valida = Validado,

    [Description("Demonstração")]
    Demonstracao = 1,

    [Description("Não habilitada")]
    LicencaBloqueada = 2,
    Invalida = LicencaBloqueada,

    [Description("Expirada")]
    EXPIRADA = 3,

    [Description("Banco sem correspondência")]
    BANCO_SEM_CORRESPONDENCIA = 4
}
