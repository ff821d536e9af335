namespace ValraRen.Model;

/// <summary>
/// Title and total text of one grid column, with its value style and highlight colour.
/// </summary>
public partial class ColunaTotal(string titulo, string total, eEstiloTotalColuna estilo = eEstiloTotalColuna.Texto, eCorDestaque corDestaque = eCorDestaque.Neutro)
{
    public string Titulo { get; } = titulo;
    public string Total { get; } = total;
    public eEstiloTotalColuna Estilo { get; } = estilo;
    public eCorDestaque CorDestaque { get; } = corDestaque;
}
