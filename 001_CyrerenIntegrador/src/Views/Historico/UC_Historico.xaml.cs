namespace Cyreren.Integrador.Views.Historico
{
    /// <summary>
    /// Visual kind of a history entry, neutral, success or error.
    /// </summary>
    public enum eTipoCaracteristica
    {
        Comum,
        Sucesso,
        Erro
    }
}
