namespace ValraRen.Views.Modulos.Clientes.CurvaABC
{
    /// <summary>
    /// Whether rows are listed individually or grouped.
    /// </summary>
    public enum eAgrupamentoRelatorioCurvaABC
    {
        Todos,
        Agrupado
    }
}
