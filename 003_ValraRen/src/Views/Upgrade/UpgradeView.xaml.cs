/*
 * Window where a user asks for a quote for the Plano Indústria through CrmServices, using the
 * token and user held in SessionSettings. When it loads, it closes if no user is in the session;
 * otherwise it allows the request only for administrators. The click handler sets a busy flag
 * around the awaited request. On success it thanks the user and closes; on failure it shows an
 * error and stays open.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using ValraRen.Services;
using ValraRen.Storages;
using Serilog;

namespace ValraRen.Views.Upgrade;

public partial class UpgradeView : Window, INotifyPropertyChanged
{
    /***************************************************************************************************************
     * ATRIBUTOS
     ***************************************************************************************************************/

    private bool _processando;
    private bool _podeSolicitarOrcamento;

    /***************************************************************************************************************
     * PROPRIEDADES
     ***************************************************************************************************************/

    public bool Processando
    {
        get => _processando;

        // Only this window changes the flag; other code can read it and watch for changes through
        // PropertyChanged.
        private set
        {
            // The equality guard raises PropertyChanged only on a real change, so assigning the
            // same value twice notifies once.
            if (_processando == value) return;

            _processando = value;
            OnPropertyChanged();
        }
    }

    public bool PodeSolicitarOrcamento
    {
        get => _podeSolicitarOrcamento;

        private set
        {
            if (_podeSolicitarOrcamento == value) return;

            _podeSolicitarOrcamento = value;
            OnPropertyChanged();
        }
    }

    public event PropertyChangedEventHandler? PropertyChanged;

    /***************************************************************************************************************
     * CONSTRUTORES
     ***************************************************************************************************************/

    public UpgradeView() => InitializeComponent();

    /***************************************************************************************************************
     * EVENTOS
     ***************************************************************************************************************/

    private async void BotaoOrcamento_Click(object sender, RoutedEventArgs e)
    {
        // With no session token, no request is made and the click does nothing, with no message
        // shown.
        if (SessionSettings.Token is null)
            return;

        try
        {
            Processando = true;

            await CrmServices.SolicitaOrcamentoPlanoIndustriaAsync(SessionSettings.Token);

            // The flag is cleared before the modal message box, so the busy state ends while the
            // thank-you dialog waits for OK.
            Processando = false;

            MessageBox.Show("Obrigado pelo interesse no Plano Indústria!\n\nEm breve, você receberá um contato com mais informações.", "Orçamento solicitado", MessageBoxButton.OK, MessageBoxImage.Information);
            // Close runs only after the user dismisses the dialog, because MessageBox.Show blocks
            // until then.
            Close();

            Log.Information("[Solicitar orçamento plano indústria]: Orçamento solicitado");

        }
        catch (Exception ex)
        {
            // On failure the window stays open with the busy flag cleared, and another click runs
            // the request again.
            Processando = false;
            MessageBox.Show("Desculpe, não foi possível solicitar um orçamento.\n\nPor favor, verifique sua conexão à internet e tente novamente.", "Erro ao solicitar orçamento", MessageBoxButton.OK, MessageBoxImage.Error);
            Log.Error(ex, "[Solicitar orçamento plano indústria]: Erro");
        }
    }

    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        // A window opened with no logged-in user closes at once.
        if (SessionSettings.Usuario is null)
        {
            Close();
            return;
        }

        // Only administrators get true here; the click handler itself does not check this flag.
        PodeSolicitarOrcamento = SessionSettings.Usuario.Administrador;
    }

    /// <summary>
    /// CallerMemberName fills in the calling property's name, so the setters pass no argument.
    /// </summary>
    protected void OnPropertyChanged([CallerMemberName] string? propertyName = null) =>
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
}
