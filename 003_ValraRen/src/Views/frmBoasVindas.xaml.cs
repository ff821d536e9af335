/*
 * Welcome window with three choices: closing to go on without a license, opening the settings
 * dialog on its license tab, or opening the quote request form. Both dialogs are modal and owned
 * by this window.
 */
using ValraRen.Helpers.Extensions;
using ValraRen.Storages;
using ValraRen.Views.Configuracoes;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views
{
	public partial class frmBoasVindas : Window
	{
		public frmBoasVindas()
		{
			InitializeComponent();
		}

		private void BotaoSemLicenca_Click(object sender, RoutedEventArgs e)
		{
			Close();
		}

		private void BotaoLicenca_Click(object sender, RoutedEventArgs e)
		{
			new ConfiguracoesView(null, eConfiguracoesAbaInicial.Licenca).ShowDialog(this);
		}
		private void Adquirir_Click(object sender, RoutedEventArgs e)
		{
			new frmSolicitarOrcamento().ShowDialog(this);
		}
	}
}
