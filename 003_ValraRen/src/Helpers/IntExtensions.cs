/*
 * Formats integers with the culture's digit grouping. DescricaoTotal uses the singular label only
 * for exactly 1, so (5, "item", "itens") gives "5 itens".
 */
namespace ValraRen.Helpers;

public static class IntExtensions
{
    public static string ConverteParaString(this int numero) => $"{numero:n0}";

    public static string DescricaoTotal(this int numero, string descricaoSingular, string descricaoPlural)
    {
        string texto = numero == 1 ? descricaoSingular : descricaoPlural;

        return $"{numero:N0} {texto}";
    }
}
