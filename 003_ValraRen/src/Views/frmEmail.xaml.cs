/*
 * Modal window that sends a message through the IMailSender passed in, binding the form to its own
 * properties. Sender name and address are read from Preferencias on construction and again on
 * load, and are written back on unload. Sending checks the required fields, splits the recipient
 * text into addresses and awaits the sender behind a wait indicator. Success closes the window,
 * and failure leaves it open.
 */
using PropertyChanged;
using ValraRen.Services;
using ValraRen.Services.MailService;
using ValraRen.Storages;
using Serilog;
using System;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views
{
	public partial class frmEmail : Window, System.ComponentModel.INotifyPropertyChanged
	{
		private readonly IMailSender _mailSender;

		public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

		/// <summary>A lista de destinatários, separados por vírgula ou em linhas diferentes</summary>
		public string EmailsDestinatarios
		{
			get => _emailsDestinatarios;
			set
			{
				// Raises PropertyChanged only on a real change, compared ordinally, so bindings
				// are not refreshed for identical text; the other setters follow the same pattern.
				if (string.Equals(_emailsDestinatarios, value, StringComparison.Ordinal))
					return;
				_emailsDestinatarios = value;
				OnPropertyChanged();
			}
		}
		private string _emailsDestinatarios;

		/// <summary>Nome que aparecerá na mensagem</summary>
		public string NomeRemetente
		{
			get => _nomeRemetente;
			set
			{
				if (string.Equals(_nomeRemetente, value, StringComparison.Ordinal))
					return;
				_nomeRemetente = value;
				OnPropertyChanged();
			}
		}
		private string _nomeRemetente;

		/// <summary>Email que aparecerá na mensagem como remetente</summary>
		public string EmailRemetente
		{
			get => _emailRemetente;
			set
			{
				if (string.Equals(_emailRemetente, value, StringComparison.Ordinal))
					return;
				_emailRemetente = value;
				OnPropertyChanged();
			}
		}
		private string _emailRemetente;

		/// <summary>A mensagem</summary>
		public string Mensagem
		{
			get => _mensagem;
			set
			{
				if (string.Equals(_mensagem, value, StringComparison.Ordinal))
					return;
				_mensagem = value;
				OnPropertyChanged();
			}
		}
		private string _mensagem;

		/// <summary>Exibir a mensagem "Aguarde"</summary>
		public bool AguardeVisivel
		{
			get => _aguardeVisivel;
			private set
			{
				if (_aguardeVisivel == value)
					return;
				_aguardeVisivel = value;
				OnPropertyChanged();
			}
		}
		private bool _aguardeVisivel;

		/// <summary>
		/// CallerMemberName fills in the calling property's name, so the setters call this with no
		/// argument.
		/// </summary>
		protected void OnPropertyChanged([CallerMemberName] string? name = null)
			=> PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(name));

		public frmEmail(IMailSender mailSender)
		{
			InitializeComponent();
			_mailSender = mailSender;
			CarregaPreferencias();
		}

		private void CarregaPreferencias()
		{
			var prefs = Preferencias.GetPreferencias();
			NomeRemetente = prefs.Email_NomeRemetente;
			EmailRemetente = prefs.Email_EmailRemetente;
		}

		private async void Window_Loaded(object sender, RoutedEventArgs e)
		{
			DataContext = this;

			CarregaCamposPredefinidos();

			txtDestinatarios.Focus();
			TelemetriaStorage.RegistrarEvento("Janela de enviar email");
		}

		private void CarregaCamposPredefinidos()
		{
			var prefs = Preferencias.GetPreferencias();
			NomeRemetente = prefs.Email_NomeRemetente;
			EmailRemetente = prefs.Email_EmailRemetente;
		}

		private bool CamposEstaoPreenchidos()
		{
			// Mensagem is not part of this check, so an empty message can still be sent.
			return !string.IsNullOrWhiteSpace(EmailsDestinatarios) &&
				!string.IsNullOrWhiteSpace(NomeRemetente) &&
				!string.IsNullOrWhiteSpace(EmailRemetente);
		}

		private async void btnEnviar_Click(object sender, RoutedEventArgs e)
		{
			// This check must run first, because ObterEmailsDestinatarios calls Replace on
			// EmailsDestinatarios and would throw on null.
			if (!CamposEstaoPreenchidos())
			{
				MessageBox.Show("Preencha todos os campos!", Title, MessageBoxButton.OK, MessageBoxImage.Asterisk);
				return;
			}

			// The button stays disabled for the whole send so a second click cannot start a
			// parallel send, and finally restores it on every path.
			btnEnviar.Content = "Enviando...";
			btnEnviar.IsEnabled = false;

			try
			{
				AguardeVisivel = true;

				var destinatarios = ObterEmailsDestinatarios();

				await _mailSender.EnviarEmailAsync(
								NomeRemetente,
								EmailRemetente,
								destinatarios,
								Mensagem);

				AguardeVisivel = false;

				MessageBox.Show("Email enviado com sucesso!", Title, MessageBoxButton.OK, MessageBoxImage.Asterisk);

				Close();
				TelemetriaStorage.RegistrarEvento("Email enviado");

				Log.Information("[Envio de email]: Enviado com sucesso");
			}
			catch (Exception ex)
			{
				// Any exception from the send lands here, and the window stays open so the user
				// can retry; details go only to the log and telemetry.
				AguardeVisivel = false;
				MessageBox.Show("Não foi possível enviar o email. Tente novamente mais tarde.", "Erro ao enviar email", MessageBoxButton.OK, MessageBoxImage.Warning);
				TelemetriaStorage.RegistrarErro("Erro ao enviar email.");
				Log.Error(ex, "[Envio de email]: Erro");
			}
			finally
			{
				btnEnviar.Content = "Enviar";
				btnEnviar.IsEnabled = true;
			}
		}

		/// <summary>
		/// Assigns the current sender name and address onto the object returned by
		/// Preferencias.GetPreferencias, which CarregaPreferencias reads on the next construction.
		/// </summary>
		private void WindowNoMinimize_Unloaded(object sender, RoutedEventArgs e)
		{
			var prefs = Preferencias.GetPreferencias();
			prefs.Email_NomeRemetente = NomeRemetente;
			prefs.Email_EmailRemetente = EmailRemetente;
		}

		private string[] ObterEmailsDestinatarios()
		{
			return EmailsDestinatarios
				.Replace("\r", "")
				.Split(',', ';', ' ', '\n')
				.Where(t => t.Contains("@"))
				.ToArray();
		}
	}
}
