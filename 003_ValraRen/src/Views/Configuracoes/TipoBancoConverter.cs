using System;
using System.Globalization;
using System.Windows.Data;

namespace ValraRen.Views.Configuracoes
{
    /// <summary>
    /// Converte entre o valor do enum eTipoBanco e o valor do parâmetro do radiobutton.
    /// </summary>
    public class TipoBancoConverter : IValueConverter
    {
        /// <summary>
        /// Checks the radio button whose parameter equals the bound enum value. Both value and
        /// parameter must be eTipoBanco, or the cast throws.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return (eTipoBanco)parameter == (eTipoBanco)value;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Only a checked button writes its parameter back. An unchecked one returns null.
            if ((bool)value == false)
            {
                return null;
            }
            return parameter;
        }
    }
}
