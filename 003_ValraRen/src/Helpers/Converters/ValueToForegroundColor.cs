using System.Globalization;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;
using ValraRen.Helpers.Extensions;

namespace ValraRen.Helpers.Converters
{
	public class ValueToForegroundColor : IValueConverter
	{
		public object Convert(object? value, Type targetType, object parameter, CultureInfo culture)
		{
			if (value is null)
			{
				return (SolidColorBrush)Application.Current.FindResource("Texto");
			}

			// Se for um tipo decimal
			if (value is decimal decimalValor)
			{
				// Decimal zero counts as positive money here, with no neutral colour.
				return GetDecimalBrush(decimalValor);
			}
			// Trata qualquer valor númerico como numero não representativo de dinheiro
			else if (value.GetType().IsNumericType())
			{
				// Non-decimal numbers only tell negative from non-negative, and a negative one
				// still uses the money-negative brush.
				return GetNumericBrush(value);
			}

			return (SolidColorBrush)Application.Current.FindResource("TextoSecundario");
		}

		private SolidColorBrush GetDecimalBrush(decimal valor)
		{
			if (valor < 0)
			{
				return (SolidColorBrush)Application.Current.FindResource("DinheiroNegativo");
			}
			else
			{
				return (SolidColorBrush)Application.Current.FindResource("DinheiroPositivo");
			}
		}

		private SolidColorBrush GetNumericBrush(object valor)
		{
			// Compared as a double, so -0.4 is negative and no number overflows; NaN is not
			// negative.
			if (System.Convert.ToDouble(valor) < 0)
			{
				return (SolidColorBrush)Application.Current.FindResource("DinheiroNegativo");
			}
			else
			{
				return (SolidColorBrush)Application.Current.FindResource("TextoSecundario");
			}
		}

		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			throw new NotImplementedException();
		}
	}
}
