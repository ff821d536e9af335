using System.Globalization;
using System.Windows.Data;

namespace ValraRen.Helpers.Converters
{
	/// <summary>
	/// Colours a money value (decimal) with the Dinheiro brushes: negative, positive or zero.
	/// </summary>
	public class DecimalToMoneyColorConverter : IValueConverter
	{
		public object Convert(object? value, Type targetType, object parameter, CultureInfo culture)
		{
			if (value is not decimal valor) return "";
			return NumberToColorConverter.GetColor(valor < 0 ? "DinheiroNegativo" : valor > 0 ? "DinheiroPositivo" : "DinheiroNeutro");
		}

		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			throw new NotImplementedException();
		}
	}
}
