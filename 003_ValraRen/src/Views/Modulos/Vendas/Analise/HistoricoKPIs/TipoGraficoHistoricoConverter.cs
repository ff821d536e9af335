/*
 * WPF converter for a choice among eTipoPeriodo values: each control gets true when the bound
 * value equals its parameter.
 */
using ValraRen.Model;
using System.Windows.Data;

namespace ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs;

public class TipoGraficoHistoricoConverter : IValueConverter
{
    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
        // The parameter must be an eTipoPeriodo value, not text, or the cast throws.
        return (eTipoPeriodo)parameter == (eTipoPeriodo)value;
    }

    public object? ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
        // A cleared flag gives null, and a set flag gives the control's own value.
        if ((bool)value == false)
            return null;

        return parameter;
    }
}
