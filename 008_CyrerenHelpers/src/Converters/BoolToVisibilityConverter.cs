/*
 * Maps a bool to WPF Visibility for binding: true shows the element, false collapses it so it
 * takes no layout space, and ConvertBack reverses this.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace Cyreren.Helpers.Converters
{
    public class BoolToVisibilityConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            bool parsedValue = (bool)value;

            return parsedValue ? Visibility.Visible : Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Only Visible maps back to true; Hidden and Collapsed both give false.
            Visibility parsedValue = (Visibility)value;
            return parsedValue == Visibility.Visible;
        }
    }
}
