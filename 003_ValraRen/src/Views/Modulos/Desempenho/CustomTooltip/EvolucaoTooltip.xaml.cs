/*
 * A chart tooltip control that stores the data and selection mode LiveCharts assigns to it and
 * raises PropertyChanged only when a value actually changes, so its own XAML bindings refresh.
 */
using LiveCharts;
using LiveCharts.Wpf;
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Desempenho.CustomTooltip
{
    /// <summary>
    /// Interaction logic for EvolucaoTooltip.xaml
    /// </summary>
    public partial class EvolucaoTooltip : UserControl, IChartTooltip
    {
        private TooltipData _data;
        private TooltipSelectionMode? _selectionMode;

        public TooltipData Data
        {
            get => _data;
            set
            {
                // The static Equals treats two nulls as equal, so reassigning the same data or
                // null raises no notification.
                if (Equals(_data, value)) return;
                _data = value;
                OnPropertyChanged();
            }
        }
        public TooltipSelectionMode? SelectionMode
        {
            get => _selectionMode;
            set
            {
                // Nullable.Equals treats two nulls as equal and otherwise compares the underlying
                // enum values.
                if (Nullable.Equals(_selectionMode, value)) return;
                _selectionMode = value;
                OnPropertyChanged();
            }
        }

        public event PropertyChangedEventHandler PropertyChanged;
        protected virtual void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        public EvolucaoTooltip()
        {
            InitializeComponent();
            // Making the control its own DataContext lets the XAML bind straight to Data and
            // SelectionMode.
            DataContext = this;
        }
    }
}
