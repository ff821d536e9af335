/*
 * Window that only closes itself when its OK button is clicked, holding no state.
 */
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views
{
	public partial class NovidadesView : Window
	{
		public NovidadesView()
		{
			InitializeComponent();
		}

		private void BotaoOK_Click(object sender, RoutedEventArgs e)
		{
			Close();
		}
	}
}
