namespace Cyreren.Core.Licenciamento
{
    /// <summary>
    /// The programs a licence and telemetry are asked for; the number goes into the licence route and the telemetry.
    /// </summary>
    public enum eSistema
    {
        Analise = 1,
        Mapas = 2,
        Integrador = 3
    }
}
