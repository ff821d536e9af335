/*
 * Formatting helpers callable on any object, using the current culture. FormatAsTipoSelecao
 * chooses a money, whole-number or two-decimal format from an eTipoSelecao value.
 */
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Helpers;

public static class ObjectExtensions
{
    /// <summary>
    /// Format specifiers apply only to IFormattable values. Other objects print through ToString,
    /// and null prints as an empty string.
    /// </summary>
    public static string FormatAsNumeric(this object valor) => $"{valor:n0}";

    /// <summary>
    /// The format is built at runtime, so decimalPlaces 3 gives "{0:n3}" and 1234.5678 shows as
    /// 1,234.568 under en-US.
    /// </summary>
    public static string FormatAsNumericWithDecimalPlaces(this object valor, int decimalPlaces = 2) => string.Format("{0:n" + decimalPlaces + "}", valor);

    /// <summary>
    /// "p" multiplies by 100, so 0.125 shows as 12.50 with the culture's percent sign.
    /// </summary>
    public static string FormatAsPercentage(this object valor) => $"{valor:p}";

    public static string FormatAsMoney(this object valor) => $"{valor:C}";

    /// <summary>
    /// Valor, Rentabilidade and every ValorAdicional case format as money. Quantidade shows as a
    /// whole number, and Quilos, Litros and Metros show two decimals. Any other selection falls
    /// back to ToString, with null giving an empty string.
    /// </summary>
    public static string FormatAsTipoSelecao(this object valor, eTipoSelecao tipoSelecao)
    {
        return tipoSelecao switch
        {
            eTipoSelecao.Valor => valor.FormatAsMoney(),
            eTipoSelecao.Rentabilidade => valor.FormatAsMoney(),
            eTipoSelecao.ValorAdicional1 => valor.FormatAsMoney(),
            eTipoSelecao.ValorAdicional2 => valor.FormatAsMoney(),
            eTipoSelecao.ValorAdicional3 => valor.FormatAsMoney(),
            eTipoSelecao.ValorAdicional4 => valor.FormatAsMoney(),
            eTipoSelecao.ValorAdicional5 => valor.FormatAsMoney(),
            eTipoSelecao.Quantidade => valor.FormatAsNumeric(),
            eTipoSelecao.Quilos => valor.FormatAsNumericWithDecimalPlaces(2),
            eTipoSelecao.Litros => valor.FormatAsNumericWithDecimalPlaces(2),
            eTipoSelecao.Metros => valor.FormatAsNumericWithDecimalPlaces(2),
            _ => valor?.ToString() ?? ""
        };
    }
}
