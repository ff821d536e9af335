using System.Globalization;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;

namespace ValraRen.Helpers.Converters
{
	/// <summary>
	/// Classe para converter um numero na cor válida representativa. Duplicado do Number to Color Converter para permitir uso de recursos diferentes se necessário.
	/// </summary>
	public class IntToColorConverter : IValueConverter
	{
		public object Convert(object? value, Type targetType, object parameter, CultureInfo culture)
		{
			if (value == null) return "";

			// Only boxed int gets a sign colour; every other non-null type falls through to the
			// positive colour.
			if (value is int intValor) {
				if (intValor < 0)
					return CorNumeroNegativo;
				else if (intValor > 0)
					return CorNumeroPositivo;
				else
					return CorNumeroNeutro;
			}

			return CorNumeroPositivo;
		}

		/// <summary>
		/// Resolved once when the type is first used, so later changes to these resources do not
		/// affect this converter.
		/// </summary>
		private static readonly SolidColorBrush CorNumeroNegativo = GetColor("NumeroNegativo");
		private static readonly SolidColorBrush CorNumeroPositivo = GetColor("NumeroPositivo");
		private static readonly SolidColorBrush CorNumeroNeutro = GetColor("NumeroNeutro");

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
