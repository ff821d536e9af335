/*
 * WPF converter for a choice among eTipoSelecao values, such as a group of radio buttons: each
 * control gets true when the bound value equals its parameter.
 */
using ValraRen.Views.Controls.PopupSelecao;
using System.Windows.Data;

namespace ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs;

public class TipoDashboardConverter : IValueConverter
{
    public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
        // The parameter must be an eTipoSelecao value, not its name as text, or the cast throws.
        return (eTipoSelecao)parameter == (eTipoSelecao)value;
    }

    public object? ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
    {
        // A cleared flag gives null, and a set flag gives this control's own value.
        if ((bool)value == false)
            return null;

        return parameter;
    }
}
