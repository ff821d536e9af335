/*
 * Sends a quote request for the Indústria plan through CRMServices using the token passed in, and
 * sets Processando for the duration of the call. On success it shows a thank-you message, logs the
 * request and closes the window. On failure it shows an error and leaves the window open, so the
 * user can try again.
 */
using System;
using System.ComponentModel;
using System.Windows;
using Cyreren.Core.Services;
using Serilog;

namespace Cyreren.Integrador.Views
{
    /// <summary>
    /// Quote request for the Indústria plan, sent with the logged-in administrator's token (the
    /// Integrador only lets administrators in).
    /// </summary>
    public partial class UpgradeView : Window, INotifyPropertyChanged
    {
        private readonly string _token;

        public UpgradeView(string token)
        {
            InitializeComponent();

            _token = token;
        }

        public bool Processando { get; private set; }

        public event PropertyChangedEventHandler PropertyChanged;

        private async void BotaoOrcamento_Click(object sender, RoutedEventArgs e)
        {
            // A null or blank token makes the click do nothing, and no message is shown.
            if (string.IsNullOrWhiteSpace(_token))
                return;

            try
            {
                Processando = true;

                await CRMServices.SolicitaOrcamentoPlanoIndustriaAsync(_token);

                // Cleared before the message box, which blocks, so the busy state ends as soon as
                // the request returns.
                Processando = false;

                MessageBox.Show(this, "Obrigado pelo interesse no Plano Indústria!\n\nEm breve, você receberá um contato com mais informações.", "Orçamento solicitado", MessageBoxButton.OK, MessageBoxImage.Information);
                Log.Information("[Solicitar orçamento plano indústria]: Orçamento solicitado");
                Close();
            }
            catch (Exception ex)
            {
                // Also cleared on failure so the window is not left busy. The catch also keeps
                // this async void handler from letting the exception escape.
                Processando = false;
                MessageBox.Show(this, "Desculpe, não foi possível solicitar um orçamento.\n\nPor favor, verifique sua conexão à internet e tente novamente.", "Erro ao solicitar orçamento", MessageBoxButton.OK, MessageBoxImage.Error);
                Log.Error(ex, "[Solicitar orçamento plano indústria]: Erro");
            }
        }
    }
}
