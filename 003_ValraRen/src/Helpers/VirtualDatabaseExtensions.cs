using ValraRen.VirtualDatabase;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services.Model;

namespace ValraRen.Helpers;
public static class VirtualDatabaseExtensions
{
    public static Dictionary<string, string[]> GetFiltrosDictionary(this Database virtualDatabase)
    {
        // First throws InvalidOperationException if a filter's column type has no entry in Tipos.
        List<Tipo> tiposBanco = virtualDatabase.Tipos;

        // Separando as colunas
        IOrderedEnumerable<Tipo> colunasFiltros = virtualDatabase.Filtros
            .Select(f => f.Tipo)
            .Distinct()
            .Select(f => tiposBanco.First(t => t.TipoColuna == f))
            .OrderBy(t => t.DescricaoPlural);

        // Separando os valores das colunas
        var filtrosBanco = virtualDatabase.Filtros;
        // Keys are plural labels, so ToDictionary throws if two column types share the same
        // DescricaoPlural. Values are sorted ascending, and repeated values within a type are
        // kept.
        var filtros = colunasFiltros
            .ToDictionary(
                x => x.DescricaoPlural,
                x => filtrosBanco
                        .Where(f => f.Tipo == x.TipoColuna)
                        .Select(f => f.Valor)
                        .OrderBy(v => v)
                        .ToArray());

        return filtros;
    }

    /// <summary>
    /// Retorna a descrição do tipo da coluna.
    /// </summary>
    /// <param name="virtualDatabase">Este banco virtual</param>
    /// <param name="tipo">Tipo da coluna.</param>
    public static string DescricaoTipo(this Database virtualDatabase, eTipo tipo, bool plural)
    {
        // Chooses the plural or singular label. Both paths throw if tipo is not present in Tipos.
        if (plural)
            return virtualDatabase.DescricaoTipoPlural(tipo);

        return virtualDatabase.DescricaoTipoSingular(tipo);
    }

    /// <summary>
    /// Retorna a descrição do tipo da coluna no singular.
    /// </summary>
    /// <param name="virtualDatabase">Este banco virtual</param>
    /// <param name="tipo">Tipo da coluna.</param>
    public static string DescricaoTipoSingular(this Database virtualDatabase, eTipo tipo)
    {
        ArgumentNullException.ThrowIfNull(virtualDatabase, nameof(virtualDatabase));
        // First throws InvalidOperationException when no entry in Tipos matches tipo.
        return virtualDatabase.Tipos.First(t => t.TipoColuna == tipo).DescricaoSingular;
    }

    /// <summary>
    /// Retorna a descrição do tipo da coluna no plural.
    /// </summary>
    /// <param name="virtualDatabase">Este banco virtual</param>
    /// <param name="tipo">Tipo da coluna.</param>
    public static string DescricaoTipoPlural(this Database virtualDatabase, eTipo tipo)
    {
        ArgumentNullException.ThrowIfNull(virtualDatabase, nameof(virtualDatabase));
        return virtualDatabase.Tipos.First(t => t.TipoColuna == tipo).DescricaoPlural;
    }

    /// <summary>
    /// Identifica se o tipo da coluna esta ativo.
    /// </summary>
    public static bool TipoEstaAtivo(this Database virtualDatabase, eTipo tipo)
    {
        ArgumentNullException.ThrowIfNull(virtualDatabase, nameof(virtualDatabase));
        return virtualDatabase.Tipos.First(t => t.TipoColuna == tipo).Ativo;
    }

}
