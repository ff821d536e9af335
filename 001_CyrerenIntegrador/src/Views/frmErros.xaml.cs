/*
 * Displays a window listing import errors: the list given to the constructor is stored and bound
 * to the grid once the window loads, and the button closes it.
 */
using Cyreren.Integrador.Model;
using System.Collections.Generic;
using System.Windows;

namespace Cyreren.Integrador.Views
{
    public partial class frmErros : Window
    {
        private List<ErroImportacao> _erros;

        public frmErros(List<ErroImportacao> erros)
        {
            this.InitializeComponent();
            this._erros = erros;
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            // A plain List raises no change notifications, so items added after binding won't
            // appear in the grid.
            GridErros.ItemsSource = _erros;
        }

        private void BotaoFechar_Click(object sender, RoutedEventArgs e)
        {
            Close();
        }
    }
}
