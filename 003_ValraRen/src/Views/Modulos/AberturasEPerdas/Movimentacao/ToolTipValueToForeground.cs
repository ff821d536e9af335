/*
 * Picks a tooltip text colour from the first character of the bound value's text. A leading minus
 * gives the negative-evolution brush, a leading plus the positive one, and anything else the
 * neutral one. Brushes are looked up by key in the application resources, and the conversion only
 * works one way.
 */
using System;

namespace ValraRen.Views.Modulos.AberturasEPerdas.Movimentacao
{
    public class ToolTipValueToForeground : System.Windows.Data.IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // Null, a null ToString result and empty text all fall back to the plain text brush.
            // The length check also keeps Substring from throwing.
            if (value == null)
                return System.Windows.Application.Current.FindResource("Texto") as System.Windows.Media.SolidColorBrush;

            string texto = value.ToString();

            if (texto == null)
                return System.Windows.Application.Current.FindResource("Texto") as System.Windows.Media.SolidColorBrush;

            if (texto.Length == 0)
                return System.Windows.Application.Current.FindResource("Texto") as System.Windows.Media.SolidColorBrush;

            // Only the first character is checked, so "-3,2%" gets the negative brush and "0%" the
            // neutral one.
            if (texto.Substring(0, 1) == "-")
                return System.Windows.Application.Current.FindResource("CorEvolucaoNegativaSolid") as System.Windows.Media.SolidColorBrush;
            else if (texto.Substring(0, 1) == "+")
                return System.Windows.Application.Current.FindResource("CorEvolucaoPositivaSolid") as System.Windows.Media.SolidColorBrush;
            else
                return System.Windows.Application.Current.FindResource("CorEvolucaoNeutraSolid") as System.Windows.Media.SolidColorBrush;

        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // A brush cannot be turned back into a value, so converting back always throws.
            throw new NotSupportedException();
        }
    }
}
