/*
 * Code-behind for a list box control whose constructor builds its visual tree from the XAML
 * through InitializeComponent.
 */
using System.Windows;


namespace ValraRen.Views.Controls.SuperListbox
{
    public partial class SuperListbox
    {

        public SuperListbox()
        {
            InitializeComponent();
        }

        private void ListBox_Loaded(object sender, RoutedEventArgs e)
        {
        }
    }


}
