/*
 * Asks for a password change code. Email starts as the text passed in by the caller, and
 * BotaoEmailHabilitado is recomputed from it through the IsValidEmail extension. The receive-code
 * handler requests a code for that email and license, then shows the new-password dialog under
 * this window's owner before closing itself. Processando is true during the request and is always
 * reset, and failures are shown with the exception's message.
 */
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using Serilog;
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;

namespace ValraRen.Views.Autenticacao;

public partial class RecuperarSenhaView : Window, INotifyPropertyChanged
{
    private readonly string _licenca;
    private string _email = string.Empty;
    public string Email
    {
        get => _email;
        set
        {
            if (string.Equals(_email, value, StringComparison.Ordinal))
                return;
            _email = value;
            // The dependent button state is notified together with Email, so bindings re-read the
            // enablement whenever the text changes.
            OnPropertyChanged(nameof(BotaoEmailHabilitado));
            OnPropertyChanged();
        }
    }
    public bool BotaoEmailHabilitado => !string.IsNullOrEmpty(this.Email) && this.Email.IsValidEmail();
    private bool _processando;
    public bool Processando
    {
        get => _processando;
        private set
        {
            if (_processando == value)
                return;
            _processando = value;
            OnPropertyChanged();
        }
    }

    public event PropertyChangedEventHandler? PropertyChanged;

    public RecuperarSenhaView(string licenca, string email)
    {
        InitializeComponent();
        this._licenca = licenca;
        this.Email = email;
    }

    private async void ReceberCodigo_Click(object sender, RoutedEventArgs e)
    {
        Processando = true;
        try
        {
            await AutenticacaoService.SolicitarCodigoTrocaSenha(this.Email, this._licenca);
            DefinirNovaSenhaView definirSenhaView = new DefinirNovaSenhaView(this.Email, this._licenca);
            // The new dialog is parented to this window's owner rather than to this window, which
            // closes right after that call returns.
            definirSenhaView.ShowDialog(this.Owner);
            Close();
        }
        catch (Exception ex)
        {
            // A failure keeps this dialog open so the user can retry. The new-password dialog is
            // never opened in that case.
            MessageBox.Show("Houve um problema ao tentar trocar sua senha: " + ex.Message, "Aviso", MessageBoxButton.OK, MessageBoxImage.Error);
        }
        finally
        {
            Processando = false;
        }
    }

    protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
    {
        OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
    }

    protected virtual void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
    {
        PropertyChanged?.Invoke(this, eventArgs);
    }
}
