namespace ValraRen.Model;

/// <summary>
/// A report row; Relatorio&lt;T&gt;.AtualizaVisiveis sets Visivel from the search term.
/// </summary>
public abstract class ItemRelatorio
{
    public bool Visivel { get; set; } = true;
}

/// <summary>
/// Marks a row property whose text the report search matches.
/// </summary>
[AttributeUsage(AttributeTargets.Property)]
public sealed class PesquisavelNaView : Attribute
{
}
