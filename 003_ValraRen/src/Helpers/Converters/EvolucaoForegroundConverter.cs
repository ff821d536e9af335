/*
 * Chooses a brush from application resources by the sign of a bound value: its text is parsed as a
 * number, positive and negative get their own colours, and null, blank, unparseable or zero values
 * all fall back to the neutral brush.
 */
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;

namespace ValraRen.Helpers.Converters
{
	public class EvolucaoForegroundConverter : IValueConverter
	{
		public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
		{
			if (value is null)
			{
				return (SolidColorBrush)Application.Current.FindResource("CorEvolucaoNeutraSolid");
			}

			string valorString = value.ToString();
			if (string.IsNullOrWhiteSpace(valorString))
			{
				return (SolidColorBrush)Application.Current.FindResource("CorEvolucaoNeutraSolid");
			}

			// Parses with the current thread culture rather than the converter's culture argument,
			// so under pt-BR "-3,5" becomes -3.5 and yields the negative brush.
			if (!double.TryParse(valorString, out double valorNumerico))
			{
				return (SolidColorBrush)Application.Current.FindResource("CorEvolucaoNeutraSolid");
			}

			if (valorNumerico > 0)
			{
				return (SolidColorBrush)Application.Current.FindResource("CorEvolucaoPositivaSolid");
			}
			else if (valorNumerico < 0)
			{
				return (SolidColorBrush)Application.Current.FindResource("CorEvolucaoNegativaSolid");
			}
			else
			{
				// Reached for zero, and for negative zero or NaN, since those fail both
				// comparisons.
				return (SolidColorBrush)Application.Current.FindResource("CorEvolucaoNeutraSolid");
			}
		}

		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			throw new NotImplementedException();
		}
	}
}
