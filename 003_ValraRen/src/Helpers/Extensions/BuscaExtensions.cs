using ValraRen.Model;
using ValraRen.Services;

namespace ValraRen.Helpers.Extensions
{
    /// <summary>
    /// Search over report rows: a row matches when every term of the search appears in one of its
    /// properties marked PesquisavelNaView (see BuscaHelper).
    /// </summary>
    public static class BuscaExtensions
    {
        public static IEnumerable<T> Busca<T>(this IEnumerable<T> itens, string termo)
        {
            // An empty or blank term keeps every row.
            if (string.IsNullOrWhiteSpace(termo)) return itens;
            var buscaHelper = new BuscaHelper(termo);
            var propriedadesPesquisaveis = typeof(T).GetProperties()
                .Where(p => Attribute.IsDefined(p, typeof(PesquisavelNaView)))
                .ToArray();
            return itens.Where(item => buscaHelper.EhVisivel(propriedadesPesquisaveis.Select(p => p.GetValue(item)?.ToString() ?? "").ToArray()));
        }
    }
}
