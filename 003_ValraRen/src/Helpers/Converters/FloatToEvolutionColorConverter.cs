using System.Globalization;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;

namespace ValraRen.Helpers.Converters
{
	/// <summary>
	/// Classe para converter um numero na cor válida representativa. Duplicado do Number to Color Converter para permitir uso de recursos diferentes se necessário.
	/// </summary>
	public class FloatToEvolutionColorConverter : IValueConverter
	{
		/// <summary>
		/// Only boxed float values get a colour; double, decimal and int all return an empty
		/// string.
		/// </summary>
		public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
		{
			if (value == null) return "";

			if (value is float floatValor)
			{
				if (floatValor < 0)
					return DinheiroNegativo;
				else if (floatValor > 0)
					return DinheiroPositivo;
				else
					return DinheiroNeutro;
			}

			return "";
		}

		/// <summary>
		/// These brushes are resolved when the type is first used, so Application.Current and the
		/// resources must already exist then.
		/// </summary>
		private static readonly SolidColorBrush DinheiroNegativo = GetColor("DinheiroNegativo");
		private static readonly SolidColorBrush DinheiroPositivo = GetColor("DinheiroPositivo");
		private static readonly SolidColorBrush DinheiroNeutro = GetColor("DinheiroNeutro");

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
