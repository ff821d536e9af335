/*
 * Custom LiveCharts tooltip control that holds the Data and SelectionMode the chart assigns to it.
 * It binds its own XAML to itself, and each setter ignores equal values and otherwise raises
 * PropertyChanged so the bindings refresh.
 */
using LiveCharts;
using LiveCharts.Wpf;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes.CustomTooltip
{
    /// <summary>
    /// Interaction logic for AberturaClientesTooltip.xaml
    /// </summary>
    public partial class AberturaClientesTooltip : UserControl, IChartTooltip
    {
        public AberturaClientesTooltip()
        {
            InitializeComponent();
            // Makes the XAML bindings resolve against Data and SelectionMode on this instance.
            DataContext = this;
        }

        private TooltipData _data;
        private TooltipSelectionMode? _selectionMode;

        public event PropertyChangedEventHandler? PropertyChanged;

        public TooltipData Data { get => _data; set { if (Equals(_data, value)) return; _data = value; OnPropertyChanged(); } }
        public TooltipSelectionMode? SelectionMode { get => _selectionMode; set { if (Equals(_selectionMode, value)) return; _selectionMode = value; OnPropertyChanged(); } }

        /// <summary>
        /// CallerMemberName fills in the name of the calling property setter.
        /// </summary>
        protected virtual void OnPropertyChanged([System.Runtime.CompilerServices.CallerMemberName] string? propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

    }
}
