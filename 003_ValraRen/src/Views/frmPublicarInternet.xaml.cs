/*
 * Modal window that publishes the current map online and offers ways to share the resulting link.
 * The constructor refuses without a client id and throws without export permission. On load it
 * awaits CreateOnlineMapAsync, stores the link in LinkMapa for binding and fades out the wait
 * grid. The copy, open, email and WhatsApp actions all reuse that link, and the email and WhatsApp
 * paths are blocked in demo sessions.
 */
using PropertyChanged;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Services.MailService;
using ValraRen.Services.MapasOnline;
using ValraRen.Storages;
using Serilog;
using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Input;

namespace ValraRen.Views
{
	public partial class frmPublicarInternet : Window, System.ComponentModel.INotifyPropertyChanged
	{
		private readonly MapSharingBase _compartilhamentoMapa;
		private readonly string _nomeMapa;
		private readonly string _guidCliente;
		private readonly ValraRen.VirtualDatabase.DataModel.Database _virtualDatabase;

		/// <summary>O link com todas as opções do mapa atual</summary>
		public string LinkMapa
		{
			get => _linkMapa;
			set
			{
				if (string.Equals(_linkMapa, value, StringComparison.Ordinal))
					return;
				_linkMapa = value;
				OnPropertyChanged();
			}
		}
		private string _linkMapa;

		public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

		protected void OnPropertyChanged([CallerMemberName] string? name = null)
			=> PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(name));

		public frmPublicarInternet(MapSharingBase compartilhamentoMapa,
			string nomeMapa,
			string guidCliente,
			ValraRen.VirtualDatabase.DataModel.Database virtualDatabase,
			bool usuarioPodeExportar)
		{
			InitializeComponent();

			// A null client id shows the notice and closes the window, returning before any field
			// is stored.
			if (guidCliente == null)
			{
				MessageBox.Show("O compartilhamento online está disponível apenas na versão completa do Cyreren.\n\nVerifique sua licença de uso e tente novamente.", "Compartilhamento não disponível", MessageBoxButton.OK, MessageBoxImage.Warning);
				Close();
				return;
			}

			// Lack of export permission is not shown to the user but thrown to whoever constructs
			// the window.
			if (!usuarioPodeExportar)
				throw new Exception("Usuário sem permissão para exportar");

			_compartilhamentoMapa = compartilhamentoMapa;
			_nomeMapa = nomeMapa;
			_guidCliente = guidCliente;
			_virtualDatabase = virtualDatabase;
		}

		private async void Window_Loaded(object sender, RoutedEventArgs e)
		{
			DataContext = this;
			GridAguarde.Visibility = Visibility.Visible;

			try
			{
				// Any failure here, from the network or the service, ends in the catch, which
				// closes the window instead of leaving the wait grid up.
				LinkMapa = await _compartilhamentoMapa.CreateOnlineMapAsync(_guidCliente);
				FadeOut(GridAguarde);
				TelemetriaStorage.RegistrarEvento("Publicar mapa na internet");
			}
			catch (Exception ex)
			{
				MessageBox.Show("Não foi possível criar o mapa online.\n\nVerifique a conexão com a internet e tente novamente em alguns instantes.", "Mapa não publicado", MessageBoxButton.OK, MessageBoxImage.Warning);
				Log.Error(ex, "Erro ao publicar mapa online.");
				Close();
			}
		}

		/// <summary>
		/// Animates opacity from 1 to 0 over 0.3 seconds, then hides the grid.
		/// </summary>
		private void FadeOut(System.Windows.Controls.Grid controle)
		{
			controle.Visibility = Visibility.Visible;

			// FillBehavior.Stop drops the animated value when the animation ends, so opacity snaps
			// back to its base value. The Completed handler below hides the grid to keep it from
			// reappearing.
			var doubleAnim = new System.Windows.Media.Animation.DoubleAnimation
			{
				From = 1,
				To = 0,
				FillBehavior = System.Windows.Media.Animation.FillBehavior.Stop,
				Duration = new Duration(TimeSpan.FromSeconds(0.3))
			};

			var sb = new System.Windows.Media.Animation.Storyboard();
			sb.Children.Add(doubleAnim);
			System.Windows.Media.Animation.Storyboard.SetTarget(doubleAnim, GridAguarde);
			System.Windows.Media.Animation.Storyboard.SetTargetProperty(doubleAnim, new PropertyPath(FrameworkElement.OpacityProperty));

			// Hidden rather than Collapsed keeps the grid's layout space.
			sb.Completed += (s, a) => controle.Visibility = Visibility.Hidden;
			sb.Begin();
		}

		private void CopiarLink_Click(object sender, RoutedEventArgs e)
		{
			Clipboard.SetText(LinkMapa);
			MessageBox.Show("O link do mapa online foi copiado para a área de transferência.", "Link copiado", MessageBoxButton.OK, MessageBoxImage.Asterisk);
		}

		private void LinkMapa_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
		{
			// UseShellExecute lets the shell open the URL in the default browser; without it the
			// URL would be treated as an executable path.
			Process.Start(new ProcessStartInfo(LinkMapa) { UseShellExecute = true });
		}

		private void EnviarPorEmail_Click(object sender, RoutedEventArgs e)
		{
			if (SessionSettings.EhDemonstracao)
			{
				MessageBox.Show("O compartilhamento por email está disponível apenas na versão completa do Cyreren.\n\nVerifique sua licença de uso e tente novamente.", "Compartilhamento não disponível", MessageBoxButton.OK, MessageBoxImage.Warning);
				return;
			}

			// The mail sender gets the map name, the link, a date seven days from today, and the
			// virtual database's selected date range and filters. For a map published on a Monday,
			// that date is the following Monday.
			var mailSender = new MapMailSender(_nomeMapa, LinkMapa, DateTime.Today.AddDays(7), _virtualDatabase.DataInicialSelecionada, _virtualDatabase.DataFinalSelecionada, _virtualDatabase.GetFiltrosDictionary());
			new frmEmail(mailSender).ShowDialog(this);
		}

		private void EnviarPorWhatsApp_Click(object sender, RoutedEventArgs e)
		{
			if (SessionSettings.EhDemonstracao)
			{
				MessageBox.Show("O compartilhamento por Whatsapp está disponível apenas na versão completa do Cyreren.\n\nVerifique sua licença de uso e tente novamente.", "Compartilhamento não disponível", MessageBoxButton.OK, MessageBoxImage.Warning);
				return;
			}

			var urlFactory = new UrlFactory(new Uri("https://api.whatsapp.com/send"));
			// UrlFactory carries the message as the text query parameter; a map named Vendas gives
			// text beginning "Vendas: " followed by the link.
			urlFactory.AddParameter("text", $"{_nomeMapa}: {_linkMapa}\n\nMapa gerado pelo Cyreren BI");

			Process.Start(new ProcessStartInfo(urlFactory.GetFullUrl().ToString()) { UseShellExecute = true });
			TelemetriaStorage.RegistrarEvento("Mapa compartilhado por Whatsapp");
		}
	}
}
