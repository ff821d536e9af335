/*
 * LoadingGrid is a user control that exposes Tamanho and Legenda as bindable properties for its
 * XAML. Each property raises PropertyChanged only when its value actually changes.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows.Controls;


namespace ValraRen.Controls.LoadingGrid
{
    /// <summary>
    /// Interação lógica para LoadingGrid.xam
    /// </summary>
    public partial class LoadingGrid : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// Starts at 200 until a caller or binding sets another size.
        /// </summary>
        private double _tamanho = 200;
        public double Tamanho
        {
            get => _tamanho;
            set
            {
                if(_tamanho == value)
                    return;

                _tamanho = value;
                OnPropertyChanged(nameof(Tamanho));
            }
        }

        private string _legenda = string.Empty;
        public string Legenda
        {
            get => _legenda;
            set
            {
                // The comparison is ordinal, so a change in letter case alone counts as a change
                // and notifies.
                if(string.Equals(_legenda, value))
                    return;

                _legenda = value;
                OnPropertyChanged(nameof(Legenda));
            }
        }

        public event PropertyChangedEventHandler? PropertyChanged;

        public LoadingGrid()
        {
            InitializeComponent();
        }

        protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
