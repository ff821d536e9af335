using System.Globalization;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;

namespace ValraRen.Helpers.Converters
{
	/// <summary>
	/// Classe para converter um numero na cor válida representativa. Duplicado do Number to Color Converter para permitir uso de recursos diferentes se necessário.
	/// </summary>
	public class DoubleToColorConverter : IValueConverter
	{
		public object Convert(object? value, Type targetType, object parameter, CultureInfo culture)
		{
			// Null yields an empty string rather than a brush, so the bound property receives a
			// non-brush value.
			if (value == null) return "";

			if (value is double doubleValor) {
				if (doubleValor < 0)
					return GetColor("NumeroNegativo");
				else if (doubleValor > 0)
					return GetColor("NumeroPositivo");
				else
					return GetColor("NumeroNeutro");
			}

			// Any non-double value, including int or decimal, falls through to the positive
			// colour.
			return GetColor("NumeroPositivo");
		}

		/// <summary>
		/// FindResource throws if the key is missing, and the cast throws if the resource is not a
		/// SolidColorBrush.
		/// </summary>
		public static SolidColorBrush GetColor(string colorName)
		{
			return (SolidColorBrush)Application.Current.FindResource(colorName);
		}

		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			throw new NotImplementedException();
		}
	}
}
