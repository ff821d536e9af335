/*
 * Maps an element's EstiloTotalColuna to the presentation used in report grids. One mapping picks
 * WPF cell styles from the application resources in plain, right-border and left-border variants,
 * and another picks a numeric format string. Dinheiro, Numerico and Percentual each have their own
 * entry, and every other value falls back to the generic DataGrid style and "N".
 */
using System.Windows;

namespace ValraRen.Model.Elemento
{
    public static class ElementoExtensions
    {
        /// <summary>
        /// Looks the style up through the Resources indexer, which yields null for a missing key,
        /// so the cast returns null instead of throwing.
        /// </summary>
        public static Style GetEstiloColuna(this IElemento elemento)
        {
            switch (elemento.EstiloTotalColuna)
            {
                case eEstiloTotalColuna.Dinheiro:
                    return (Style)Application.Current.Resources["DinheiroCellStyle"];

                case eEstiloTotalColuna.Numerico:
                    return (Style)Application.Current.Resources["NumericoCellStyle"];

                case eEstiloTotalColuna.Percentual:
                    return (Style)Application.Current.Resources["PercentualCellStyle"];

                default:
                    return (Style)Application.Current.Resources["DataGridCellStyle"];
            }
        }
        /// <summary>
        /// Follows the same mapping as GetEstiloColuna but uses the resource keys ending in
        /// "BorderRight".
        /// </summary>
        public static Style GetEstiloColunaBorderRight(this IElemento elemento)
        {
            switch (elemento.EstiloTotalColuna)
            {
                case eEstiloTotalColuna.Dinheiro:
                    return (Style)Application.Current.Resources["DinheiroCellStyleBorderRight"];

                case eEstiloTotalColuna.Numerico:
                    return (Style)Application.Current.Resources["NumericoCellStyleBorderRight"];

                case eEstiloTotalColuna.Percentual:
                    return (Style)Application.Current.Resources["PercentualCellStyleBorderRight"];

                default:
                    return (Style)Application.Current.Resources["DataGridCellStyleBorderRight"];
            }
        }
        /// <summary>
        /// Follows the same mapping again but uses the keys ending in "BorderLeft".
        /// </summary>
        public static Style GetEstiloColunaBorderLeft(this IElemento elemento)
        {
            switch (elemento.EstiloTotalColuna)
            {
                case eEstiloTotalColuna.Dinheiro:
                    return (Style)Application.Current.Resources["DinheiroCellStyleBorderLeft"];

                case eEstiloTotalColuna.Numerico:
                    return (Style)Application.Current.Resources["NumericoCellStyleBorderLeft"];

                case eEstiloTotalColuna.Percentual:
                    return (Style)Application.Current.Resources["PercentualCellStyleBorderLeft"];

                default:
                    return (Style)Application.Current.Resources["DataGridCellStyleBorderLeft"];
            }
        }
        /// <summary>
        /// These are .NET custom numeric formats. Dinheiro turns 1234.5 into "R$ 1,234.50",
        /// Numerico turns 1234.6 into "1,235", and Percentual multiplies by 100, so 0.125 becomes
        /// "12.50%". Separators follow the current culture.
        /// </summary>
        public static string GetStringFormat(this IElemento elemento)
        {
            switch(elemento.EstiloTotalColuna)
            {
                case eEstiloTotalColuna.Dinheiro: return "R$ #,##0.00";

                case eEstiloTotalColuna.Numerico: return "#,##0";

                case eEstiloTotalColuna.Percentual: return "#,##0.00%";

                // "N" is the standard number format with the culture's default number of decimals.
                default: return "N";
            }
        }
    }
}
