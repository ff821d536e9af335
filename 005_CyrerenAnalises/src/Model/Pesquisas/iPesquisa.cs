namespace Cyreren.Analises.Model.Pesquisas
{
    /// <summary>
    /// Marks the classes that describe one analysis (Comparação, Evolução, Fotografe, ...).
    /// </summary>
    public interface iPesquisa
    {
    }
}
