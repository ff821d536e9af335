using System.Windows.Controls;

namespace ValraRen.Views.Controls.Abas
{
    /// <summary>
    /// Lógica interna para NovaAba.xaml
    /// </summary>
    public partial class NovaAba : UserControl
    {

        /// <summary>
        /// TabsControl inserts real tabs before this element and opens a blank page on click.
        /// </summary>
        public NovaAba()
        {
            InitializeComponent();
        }
    }
}
