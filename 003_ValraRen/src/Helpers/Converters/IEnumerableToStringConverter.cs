using System.Collections;
using System.Globalization;
using System.Windows.Data;

namespace ValraRen.Helpers.Converters
{
	public class IEnumerableToStringConverter : IValueConverter
	{
		public object Convert(object? value, Type targetType, object parameter, CultureInfo culture)
		{
			// Lists of value types such as int are not IEnumerable<object> and produce an empty
			// string.
			if (value is not IEnumerable<object> listaObj) return "";

			// Convert list to a string ordered alphabetically
			string nomes = string.Join("\n", listaObj.Select(x => x.ToString()).OrderBy(x => x).Take(5));

			// Measure the list
			int totalListSize = listaObj.Count();

			// Append how many others are there
			if (totalListSize > 5) {
				// With 8 items the text ends "...e mais 3". The list is enumerated twice, once to
				// join and once to count.
				nomes += $"\n\n...e mais {totalListSize - 5}";
			}
			return nomes;
		}

		public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
		{
			throw new NotImplementedException();
		}
	}
}
