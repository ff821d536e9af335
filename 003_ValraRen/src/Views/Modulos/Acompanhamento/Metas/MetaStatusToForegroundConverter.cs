/*
 * WPF one-way binding converter that turns an eStatusMeta into a foreground brush taken from the
 * application's resources.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas
{
    public class MetaStatusToForegroundConverter : IValueConverter
    {
        /// <summary>
        /// Null, a value that is not an eStatusMeta, and any status other than Atingida or
        /// NaoAlcancada all fall to the default arm and get the TextoSecundario brush.
        /// </summary>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture) =>
            ((value != null && value is eStatusMeta) ? (eStatusMeta?)value : null) switch
            {
                eStatusMeta.Atingida => FindResource("CorOtimo"),
                eStatusMeta.NaoAlcancada => FindResource("CorPessimo"),
                _ => FindResource("TextoSecundario")
            };

        /// <summary>
        /// Converting a brush back is not supported, so use this converter only in one-way
        /// bindings.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) => throw new NotSupportedException();

        /// <summary>
        /// Looked up on every conversion; a missing key makes FindResource throw, and a resource
        /// that is not a SolidColorBrush fails the cast.
        /// </summary>
        internal static SolidColorBrush FindResource(string resourceName) => (SolidColorBrush)Application.Current.FindResource(resourceName);
    }
}
