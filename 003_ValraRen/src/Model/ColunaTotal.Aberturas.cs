namespace ValraRen.Model;

/// <summary>
/// The header tooltip given in two parts (text and detail), or by name with no total (the activity
/// tables of AberturasEPerdas).
/// </summary>
public partial class ColunaTotal
{
    public ColunaTotal(string titulo, string total, eEstiloTotalColuna estilo, eCorDestaque corDestaque, string tooltip, string detalhe)
        : this(titulo, total, estilo, corDestaque, $"{tooltip}\n\n{detalhe}") { }

    public ColunaTotal(string titulo, eCorDestaque cor, eEstiloTotalColuna estilo = eEstiloTotalColuna.Texto, string? descricao = null)
        : this(titulo, "", estilo, cor)
    {
        Tooltip = descricao;
    }
}
