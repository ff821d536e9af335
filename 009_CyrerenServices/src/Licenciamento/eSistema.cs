namespace Cyreren.Services.Licenciamento;

/// <summary>
/// The programs a licence and telemetry are asked for; the number goes into the licence route and
/// the telemetry (the same numbers as Cyreren.Core's eSistema).
/// </summary>
public enum eSistema
{
    Analise = 1,
    Mapas = 2,
    Integrador = 3
}
