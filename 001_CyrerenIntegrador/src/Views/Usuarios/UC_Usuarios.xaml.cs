namespace Cyreren.Integrador.Views.Usuarios
{
    /// <summary>
    /// Whether a supervisor sees all data or only a restricted subset.
    /// </summary>
    public enum TipoAcessoADadosSupervisor
    {
        AcessoCompleto,
        AcessoRestrito
    }
}
