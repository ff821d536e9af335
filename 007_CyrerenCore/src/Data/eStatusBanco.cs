namespace Cyreren.Core.Data
{
    /// <summary>
    /// Outcome of ConexaoSQLite.ValidaBanco, for the demonstration database or the customer's complete one.
    /// </summary>
    public enum eStatusBanco
    {
        DemonstracaoNaoEncontrado,
        DemonstracaoAdulterado,
        DemonstracaoValido,
        DemonstracaoCorrompido,
        CompletoNaoEncontrado,
        CompletoDesatualizado,
        CompletoValido,
        CompletoCorrompido
    }
}
