/*
 * Modal form that sends a free trial request to CrmServices with name, email, phone and company. A
 * click first runs Valida, then awaits the request behind a wait indicator. Success thanks the
 * user and closes the form, and failure keeps it open with an error message.
 */
using PropertyChanged;
using ValraRen.Helpers.Extensions;
using ValraRen.Services;
using Serilog;
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views
{
	public partial class frmSolicitarOrcamento : Window, INotifyPropertyChanged
	{
		public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;

		/// <summary>Habilita o botão de enviar?</summary>
		public bool EnviarHabilitado => !string.IsNullOrWhiteSpace(Nome) && !string.IsNullOrWhiteSpace(Email) && !string.IsNullOrWhiteSpace(Telefone) && !string.IsNullOrWhiteSpace(Empresa);

		/// <summary>Exibir a mensagem "Aguarde"</summary>
		public bool AguardeVisivel
		{
			get => _aguardeVisivel;
			set
			{
				if (_aguardeVisivel == value)
					return;
				_aguardeVisivel = value;
				OnPropertyChanged(nameof(AguardeVisivel));
			}
		}
		private bool _aguardeVisivel;

		/// <summary>Nome</summary>
		public string Nome
		{
			get => _nome;
			set
			{
				if (string.Equals(_nome, value, StringComparison.Ordinal))
					return;
				_nome = value;
				OnPropertyChanged(nameof(EnviarHabilitado));
				OnPropertyChanged(nameof(Nome));
			}
		}

		private string _nome;

		/// <summary>Email</summary>
		public string Email
		{
			get => _email;
			set
			{
				if (string.Equals(_email, value, StringComparison.Ordinal))
					return;
				_email = value;
				OnPropertyChanged(nameof(EnviarHabilitado));
				OnPropertyChanged(nameof(Email));
			}
		}
		private string _email;

		/// <summary>Telefone</summary>
		public string Telefone
		{
			get => _telefone;
			set
			{
				if (string.Equals(_telefone, value, StringComparison.Ordinal))
					return;
				_telefone = value;
				OnPropertyChanged(nameof(EnviarHabilitado));
				OnPropertyChanged(nameof(Telefone));
			}
		}
		private string _telefone;

		/// <summary>Empresa</summary>
		public string Empresa
		{
			get => _empresa;
			set
			{
				if (string.Equals(_empresa, value, StringComparison.Ordinal))
					return;
				_empresa = value;
				OnPropertyChanged(nameof(EnviarHabilitado));
				OnPropertyChanged(nameof(Empresa));
			}
		}
		private string _empresa;

		public frmSolicitarOrcamento()
		{
			InitializeComponent();
		}

		private async void btnEnviar_Click(object sender, RoutedEventArgs e)
		{
			// Valida runs before the wait indicator, so a rejected field shows its message without
			// touching the network.
			if (!Valida())
				return;
			
			try
			{
				AguardeVisivel = true;
				await CrmServices.SolicitarPeriodoGratis(Nome, Email, Telefone, Empresa);
				AguardeVisivel = false;
				
				MessageBox.Show("Obrigado pelo interesse no Cyreren BI!\n\nEm breve, um especialista entrará em contato para lhe auxiliar na integração de suas vendas.", "Sucesso", MessageBoxButton.OK, MessageBoxImage.Asterisk);

				Log.Information("[Solicitar período gratuito]: Pedido enviado");
				Close();
			}
			catch (Exception ex)
			{
				// The exception is logged, and the form stays open with the typed values so the
				// user can retry.
				AguardeVisivel = false;
				MessageBox.Show($"Desculpe, não foi possível enviar sua solicitação.\n\nVerifique sua conexão à internet e tente novamente, ou envie um email diretamente contato@fornecedor.example.", "Erro ao enviar", MessageBoxButton.OK, MessageBoxImage.Error);
				Log.Error(ex, "[Solicitar período gratuito]: Erro");
			}
		}

		/// <summary>
		/// Checks the fields in the order name, email, phone, company and stops at the first
		/// failure, focusing that text box. Minimum lengths are 3, 3, 8 and 2 characters, so a
		/// 7-digit phone such as 5551234 fails while 55512345 passes.
		/// </summary>
		private bool Valida()
		{
			if (Nome.Length < 3)
			{
				MessageBox.Show("Por favor, digite um nome válido.", "Nome inválido", MessageBoxButton.OK, MessageBoxImage.Warning);
				NomeText.Focus();
				return false;
			}

			// The length check comes first, skipping IsValidEmail for one- or two-character input.
			if (Email.Length < 3 || !Email.IsValidEmail())
			{
				MessageBox.Show("Por favor, digite um email válido.", "Email inválido", MessageBoxButton.OK, MessageBoxImage.Warning);
				EmailText.Focus();
				return false;
			}

			if (Telefone.Length < 8)
			{
				MessageBox.Show("Por favor, digite um telefone válido.", "Telefone inválido", MessageBoxButton.OK, MessageBoxImage.Warning);
				TelefoneText.Focus();
				return false;
			}

			if (Empresa.Length < 2)
			{
				MessageBox.Show("Por favor, digite um nome de empresa válido.", "Nome da empresa inválido", MessageBoxButton.OK, MessageBoxImage.Warning);
				EmpresaText.Focus();
				return false;
			}

			return true;
		}

		private void Window_Loaded(object sender, RoutedEventArgs e)
		{
			// Puts the cursor in the first field that Valida checks.
			NomeText.Focus();
		}

		/// <summary>
		/// Takes explicit names because each setter raises two properties.
		/// </summary>
		protected void OnPropertyChanged(string propertyName)
			=> PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
	}
}
