namespace ValraRen.Model;

/// <summary>
/// A column whose header also carries an explanatory tooltip text.
/// </summary>
public partial class ColunaTotal
{
    public string? Tooltip { get; }

    public ColunaTotal(string titulo, string total, eEstiloTotalColuna estilo, eCorDestaque corDestaque, string tooltip)
        : this(titulo, total, estilo, corDestaque)
    {
        Tooltip = tooltip;
    }
}
