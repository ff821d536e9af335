/*
 * Converts between a selected eTipoSelecao and a bool that is true when the bound value equals the
 * converter parameter.
 */
using System;
using System.Windows.Data;
using ValraRen.Model.Elemento;
using System.Globalization;
using ValraRen.Views.Controls;

namespace ValraRen.Views.Controls.PopupSelecao
{
    public class TipoRelatorioConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return (eTipoSelecao)parameter == (eTipoSelecao)value;
        }

        public object? ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        { 
            // An unchecked state yields null, and a checked one yields the parameter as the new
            // value.
            if(!(bool)value) return null;
            return parameter;
        }
    }
}
