/*
 * Shows an about page with the running assembly's version, a beta flag set by the host, and a
 * command that opens the product website in the default browser.
 */
using PropertyChanged;
using ValraRen.Helpers;
using System;
using System.Diagnostics;
using System.Reflection;
using System.Windows.Controls;
using System.Windows.Input;

namespace ValraRen.Views.Configuracoes.Paginas
{
    [AddINotifyPropertyChangedInterface]
    public partial class SobreView : UserControl
    {
        public static readonly System.Windows.DependencyProperty ProgramaBetaProperty = System.Windows.DependencyProperty.Register(nameof(ProgramaBeta), typeof(bool), typeof(SobreView), new System.Windows.FrameworkPropertyMetadata(default(bool)));
        private ICommand _visitaSite;

        public bool ProgramaBeta
        {
            get => (bool) GetValue(ProgramaBetaProperty);
            set => SetValue(ProgramaBetaProperty, value);
        }
        public static string VersaoNumero => $"Versão {Assembly.GetExecutingAssembly().GetName().Version}";

        public SobreView()
        {
            InitializeComponent();
        }

        public ICommand VisitaSite
        {
            get
            {
                // The command is created on first access and then cached, so bindings always get
                // the same instance. UseShellExecute lets the default browser handle the address.
                _visitaSite ??= new RelayCommand(() =>
                {
                    Process.Start(new ProcessStartInfo("https://www.cyreren.example") { UseShellExecute = true });
                });

                return _visitaSite;
            }
        }
    }
}
