/*
 * Custom LiveCharts tooltip: the chart writes Data and SelectionMode through IChartTooltip, each
 * setter raises PropertyChanged, and because the control is its own DataContext its XAML bindings
 * refresh with the new values.
 */
using System.Windows.Controls;
using System.ComponentModel;
using LiveCharts;
using LiveCharts.Wpf;
using System.Runtime.CompilerServices;

namespace ValraRen.Views.Modulos.AberturasEPerdas.Dashboard.CustomTooltip;
/// <summary>
/// Interação lógica para GraficoSaldoTooltip.xaml
/// </summary>
public partial class GraficoSaldoTooltip : UserControl, IChartTooltip, INotifyPropertyChanged
{
	private TooltipData? _data;
	private TooltipSelectionMode? _selectionMode;

	public event PropertyChangedEventHandler? PropertyChanged;

	public TooltipData? Data
	{
		get
		{
			return _data;
		}
		set
		{
			// Notifies only on a real change, so assigning the same data again triggers no binding
			// refresh; object.Equals also copes with either side being null.
			if (!object.Equals(_data, value))
			{
				_data = value;
				OnPropertyChanged(new PropertyChangedEventArgs(nameof(Data)));
			}
		}
	}

	public TooltipSelectionMode? SelectionMode
	{
		get
		{
			return _selectionMode;
		}
		set
		{
			if (!System.Nullable.Equals<TooltipSelectionMode>(_selectionMode, value))
			{
				_selectionMode = value;
				OnPropertyChanged(new PropertyChangedEventArgs(nameof(SelectionMode)));
			}
		}
	}

	public GraficoSaldoTooltip()
	{
		InitializeComponent();
		// Points the XAML bindings at this control's own Data and SelectionMode.
		DataContext = this;
	}

	protected void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
	{
		PropertyChanged?.Invoke(this, eventArgs);
	}
}
