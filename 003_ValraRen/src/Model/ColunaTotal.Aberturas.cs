namespace ValraRen.Model;

/// <summary>
/// A column whose header also explains what it shows (the activity tables of AberturasEPerdas).
/// </summary>
public partial class ColunaTotal
{
    public string? Descricao { get; }

    public ColunaTotal(string titulo, string total, eEstiloTotalColuna estilo, eCorDestaque corDestaque, string descricao, string? detalhe = null)
        : this(titulo, total, estilo, corDestaque)
    {
        Descricao = detalhe is null ? descricao : $"{descricao}\n\n{detalhe}";
    }

    public ColunaTotal(string titulo, eCorDestaque cor, eEstiloTotalColuna estilo = eEstiloTotalColuna.Texto, string? descricao = null)
        : this(titulo, "", estilo, cor)
    {
        Descricao = descricao;
    }
}
