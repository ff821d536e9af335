/*
 * Buys extra users from this window. The user confirms the quantity and its monthly total in a
 * message box, then CRMServices.ContratarAsync is awaited with the token given to the constructor.
 * On success the returned limit is stored and the window closes. On failure the error is logged
 * and shown, and the window stays open for another try.
 */
using System;
using System.ComponentModel;
using System.Windows;
using Cyreren.Core.Services;
using Serilog;

namespace Cyreren.Integrador.Views
{
    /// <summary>
    /// Buys extra users through the CRM (CRMServices.ContratarAsync). NovaQuantidade holds the
    /// customer's new user limit after a purchase, and stays null when nothing was bought.
    /// </summary>
    public partial class frmContratarUsuarios : Window, INotifyPropertyChanged
    {
        private readonly string _token;

        public frmContratarUsuarios(decimal valorUsuarioExtra, string token)
        {
            // The token is checked before InitializeComponent, so the window is never built
            // without one; an empty or whitespace token also raises ArgumentNullException.
            if (string.IsNullOrWhiteSpace(token))
                throw new ArgumentNullException(nameof(token));

            InitializeComponent();

            _token = token;
            ValorUsuarioExtra = valorUsuarioExtra;
        }

        public decimal ValorUsuarioExtra { get; }

        public int Quantidade { get; set; } = 1;

        /// <summary>
        /// Computed on every read, for example 3 users at 15.50 each gives 46.50, which the
        /// confirmation shows in currency format.
        /// </summary>
        public decimal ValorTotal => Quantidade * ValorUsuarioExtra;

        public bool Processando { get; private set; }

        public int? NovaQuantidade { get; private set; }

        public event PropertyChangedEventHandler PropertyChanged;

        private async void BotaoContratar_Click(object sender, RoutedEventArgs e)
        {
            // Zero or negative quantities stop here, before any confirmation or call to the CRM.
            if (Quantidade < 1)
            {
                MessageBox.Show(this, "Informe quantos usuários deseja contratar.", "Contratar usuários", MessageBoxButton.OK, MessageBoxImage.Warning);
                return;
            }

            // Any answer but Yes, including closing the box, leaves without contacting the CRM.
            if (MessageBox.Show(this, $"Confirma a contratação de {Quantidade} usuário(s) adicional(is), por {ValorTotal:C} ao mês?", "Contratar usuários",
                    MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
                return;

            try
            {
                Processando = true;

                // NovaQuantidade changes only when the call returns; if it throws, the property
                // keeps its earlier value.
                NovaQuantidade = await CRMServices.ContratarAsync(Quantidade, _token);

                Processando = false;
                Log.Information("[Contratar usuários]: {Quantidade} usuário(s) contratado(s)", Quantidade);
                MessageBox.Show(this, $"Contratação realizada! Seu novo limite é de {NovaQuantidade} usuários.", "Usuários contratados", MessageBoxButton.OK, MessageBoxImage.Information);
                Close();
            }
            catch (Exception ex)
            {
                // Processando is cleared on both paths, and the window stays open so the user can
                // retry.
                Processando = false;
                Log.Error(ex, "[Contratar usuários]: Erro");
                MessageBox.Show(this, "Desculpe, não foi possível contratar os usuários.\n\n" + ex.Message, "Erro ao contratar", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
    }
}
