/*
 * Tooltip control given to a LiveCharts chart through IChartTooltip; the chart assigns Data and
 * SelectionMode, changes are announced via PropertyChanged, and the XAML binds to this same
 * instance as its DataContext.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows.Controls;
using LiveCharts;
using LiveCharts.Wpf;

namespace ValraRen.Views.Modulos.AberturasEPerdas.Dashboard.CustomTooltip;

/// <summary>
/// Interação lógica para GraficoTooltip.xaml
/// </summary>
public partial class GraficoTooltip : UserControl, IChartTooltip, INotifyPropertyChanged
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
			// Nullable.Equals counts two nulls as equal and otherwise compares the underlying
			// values, so notification fires only when the mode actually changes.
			if (!System.Nullable.Equals<TooltipSelectionMode>(_selectionMode, value))
			{
				_selectionMode = value;
				OnPropertyChanged(new PropertyChangedEventArgs(nameof(SelectionMode)));
			}
		}
	}

	public GraficoTooltip()
	{
		InitializeComponent();
		// Set after InitializeComponent so bindings declared in the XAML resolve against this
		// instance.
		DataContext = this;
	}

	protected void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
	{
		PropertyChanged?.Invoke(this, eventArgs);
	}
}
