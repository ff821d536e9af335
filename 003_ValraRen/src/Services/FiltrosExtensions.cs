using System.Text;
using Cyreren.Services.Model;

namespace ValraRen.Services;

public static class FiltrosExtensions
{
    /// <summary>
    /// Builds one line per distinct filter type, "Description: v1, v2", with the values
    /// de-duplicated and sorted, and the lines separated by newlines. A null tipos gives an empty
    /// string.
    /// </summary>
    public static string GetFormattedValues(this IEnumerable<Filtro> filtros, IEnumerable<Tipo> tipos)
    {
        if (tipos == null)
            return "";

        var sb = new StringBuilder();
        foreach (var tipoFiltro in filtros.Select(f => f.Tipo).Distinct())
        {
            var tipoDescricao = tipos.FirstOrDefault(t => t.TipoColuna == tipoFiltro)?.DescricaoPlural;
            // Falls back to the enum name when no Tipo matches, so a filter is never left without
            // a label: the declared name, as eTipo has other names for one value (ToString may give any).
            tipoDescricao ??= typeof(eTipo).GetFields().First(f => f.IsLiteral && Equals(f.GetValue(null), tipoFiltro)).Name;
            if (sb.Length > 0)
                sb.AppendLine("");

            var valoresFiltro = string.Join(", ", filtros.Where(f => f.Tipo == tipoFiltro).Select(f => f.Valor).Distinct().OrderBy(v => v));
            sb.Append($"{tipoDescricao}: {valoresFiltro}");
        }

        return sb.ToString();
    }
}
