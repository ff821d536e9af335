using System.Globalization;
using System.Windows.Data;

namespace ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes.Controles.Relatorio;

/// <summary>
/// Shows an integer cell of the openings report, leaving it empty when it is zero.
/// </summary>
public class EmptyIntConverter : IValueConverter
{
    public object Convert(object value, Type targetType, object parameter, CultureInfo culture) =>
        value is int numero && numero == 0 ? "" : System.Convert.ToString(value, culture) ?? "";

    public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) =>
        int.TryParse(value as string, NumberStyles.Integer, culture, out var numero) ? numero : 0;
}
