using System.Globalization;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;

namespace ValraRen.Helpers.Converters
{
	/// <summary>
	/// Classe para converter um numero na cor válida representativa. Duplicado do IntToColorConverter para permitir uso de recursos diferentes se necessário.
	/// </summary>
	public class NumberToColorConverter : IValueConverter
	{
		public object Convert(object? value, Type targetType, object parameter, CultureInfo culture)
		{
			if (value == null) return "";

			// Converte o valor para um tipo numérico
			if (value is decimal decimalValor)
			{
				// Only decimal is treated as money and uses the Dinheiro brushes; other numeric
				// types use the Numero brushes.
				return GetMoneyColor(decimalValor);
			}
			else if (value is float floatValor)
			{
				return GetNumericColor(float.IsNaN(floatValor) ? 0 : Math.Sign(floatValor));
			}
			else if (value is double doubleValor)
			{
				// Only the sign is used, so infinity and doubles beyond the decimal range are
				// classified without a cast; NaN is treated as neutral.
				return GetNumericColor(double.IsNaN(doubleValor) ? 0 : Math.Sign(doubleValor));
			}
			else if (value is int intValor)
			{
				return GetNumericColor((decimal)intValor);
			}

			// Types not listed, such as long, return an empty string instead of a brush.
			return "";
		}

		private static SolidColorBrush GetMoneyColor(decimal valor)
		{
			if (valor < 0)
			{
				return GetColor("DinheiroNegativo");
			}
			else if (valor > 0)
			{
				return GetColor("DinheiroPositivo");
			}
			else
			{
				return GetColor("DinheiroNeutro");
			}
		}

		private static SolidColorBrush GetNumericColor(decimal valor)
		{
			if (valor < 0)
			{
				return GetColor("NumeroNegativo");
			}
			else if (valor > 0)
			{
				return GetColor("NumeroPositivo");
			}
			else
			{
				return GetColor("NumeroNeutro");
			}
		}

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
