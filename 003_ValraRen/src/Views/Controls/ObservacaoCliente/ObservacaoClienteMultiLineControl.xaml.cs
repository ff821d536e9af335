/*
 * A WPF user control that lists, adds and edits observations for the customer in CnpjCliente. A
 * change to CnpjCliente or VirtualDatabase starts AtualizaAsync. That method fetches the entries
 * through ObservacaoClienteServices.GetAll, tags each one with the current user id and sorts them
 * newest first. A version counter makes results from superseded loads get dropped. The text typed
 * into Observacao drives the computed button flags. Adding posts the text, clears the box, reloads
 * the list and raises ObservacoesModificadas. Editing opens a modal dialog and reloads only when
 * the dialog reports a change.
 */
using ValraRen.Helpers.Extensions;
using ValraRen.Services.ObservacaoCliente;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Command = ValraRen.Helpers.Command<ValraRen.Views.Controls.ObservacaoCliente.ObservacaoClienteListaItem>;

namespace ValraRen.Views.Controls.ObservacaoCliente;

public partial class ObservacaoClienteMultiLineControl : UserControl, INotifyPropertyChanged
{
    private string? _observacao;
    /// <summary>
    /// Both dependency properties share OnPropriedadeAlterada, so a change to either one reloads
    /// the list. WPF calls it only when the effective value changes.
    /// </summary>
    public static readonly DependencyProperty CnpjClienteProperty =
        DependencyProperty.Register(nameof(CnpjCliente), typeof(string), typeof(ObservacaoClienteMultiLineControl), new FrameworkPropertyMetadata(
            default,
            FrameworkPropertyMetadataOptions.None,
            OnPropriedadeAlterada
        ));

    public static readonly DependencyProperty VirtualDatabaseProperty =
        DependencyProperty.Register(nameof(VirtualDatabase), typeof(Database), typeof(ObservacaoClienteMultiLineControl), new FrameworkPropertyMetadata(
            default,
            FrameworkPropertyMetadataOptions.None,
            OnPropriedadeAlterada
        ));

    public string? CnpjCliente
    {
        get => (string?)GetValue(CnpjClienteProperty);
        set => SetValue(CnpjClienteProperty, value);
    }

    public Database? VirtualDatabase
    {
        get => (Database?)GetValue(VirtualDatabaseProperty);
        set => SetValue(VirtualDatabaseProperty, value);
    }
    /// <summary>
    /// async void because the WPF callback signature returns void. Nothing can await it, so every
    /// failure is caught and logged here.
    /// </summary>
    private static async void OnPropriedadeAlterada(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        try
        {
            if (dependencyObject is not ObservacaoClienteMultiLineControl bloco)
                return;

            await bloco.AtualizaAsync();
        }
        catch (Exception ex)
        {
            Serilog.Log.Error(ex, "[Painel de observações do cliente]: Erro");
        }
    }
    public string? Observacao
    {
        get => this._observacao;
        set
        {
            // Ordinal comparison, where null and "" count as different. Clearing a null value to
            // "" therefore still raises notifications.
            if (string.Equals(this._observacao, value, StringComparison.Ordinal))
                return;

            this._observacao = value;

            // These computed properties read Observacao and have no setters of their own, so they
            // are notified from here.
            OnPropertyChanged(nameof(PossuiObservacao));
            OnPropertyChanged(nameof(BotaoAdicionarHabilitado));
            OnPropertyChanged(nameof(BotaoAdicionarVisivel));
            OnPropertyChanged(nameof(Observacao));
        }
    }

    public bool PossuiObservacao => !string.IsNullOrWhiteSpace(Observacao);
    
    /// <summary>
    /// Example: with text "   " PossuiObservacao is false, so the button is disabled. With "ok" it
    /// is enabled unless an add is in progress.
    /// </summary>
    public bool BotaoAdicionarHabilitado => !Adicionando && PossuiObservacao;
    public bool BotaoAdicionarVisivel => TextoEmFoco || PossuiObservacao;

    private List<ObservacaoClienteListaItem>? _observacoesCliente;

    public List<ObservacaoClienteListaItem>? ObservacoesCliente
    {
        get => this._observacoesCliente;
        private set
        {
            // Equals compares list references. A new list with identical contents still notifies,
            // while assigning the same instance again does not.
            if (Equals(_observacoesCliente, value))
                return;

            _observacoesCliente = value;

            OnPropertyChanged(nameof(ListaVazia));
            OnPropertyChanged(nameof(ObservacoesCliente));
        }
    }

    /// <summary>
    /// true caso a lista de observações esteja vazia
    /// </summary>
    public bool ListaVazia => ObservacoesCliente == null || ObservacoesCliente.Count == 0;

    private bool _carregando;
    /// <summary>
    /// Incremented on every AtualizaAsync call. A load applies its results and clears Carregando
    /// only if it is still the latest one.
    /// </summary>
    private int _versaoCarga;

    /// <summary>
    /// true caso estejamos carregando a lista de observações
    /// </summary>
    public bool Carregando
    {
        get => this._carregando;
        private set
        {
            if (_carregando == value)
                return;

            _carregando = value;

            OnPropertyChanged(nameof(Carregando));
        }
    }

    private bool _adicionando;

    /// <summary>
    /// true caso estejamos adicionando uma observação
    /// </summary>
    public bool Adicionando
    {
        get => this._adicionando;
        private set
        {
            if (_adicionando == value)
                return;

            _adicionando = value;

            OnPropertyChanged(nameof(BotaoAdicionarHabilitado)); 
            OnPropertyChanged(nameof(Adicionando));
        }
    }

    private bool _textoEmFoco;
    public bool TextoEmFoco
    {
        get => this._textoEmFoco;
        private set
        {
            if(_textoEmFoco == value)
                return;

            _textoEmFoco = value;
            OnPropertyChanged(nameof(BotaoAdicionarVisivel));
            OnPropertyChanged(nameof(TextoEmFoco));
        }
    }

    public event EventHandler? ObservacoesModificadas;

    public ObservacaoClienteMultiLineControl()
    {
        InitializeComponent();
    }

    private async Task AtualizaAsync()
    {
        // Example: call A takes version 1 and awaits, then call B takes version 2. When A's fetch
        // returns, 1 differs from 2, so A discards its result and leaves Carregando to B.
        int versao = ++_versaoCarga;
        Carregando = false;
        // The typed text is cleared before the early returns, so it resets even when the new
        // customer or database is missing.
        Observacao = "";
        if (string.IsNullOrEmpty(CnpjCliente)) return;
        if (VirtualDatabase == null) return;
        if (SessionSettings.Token is not string token) return;
        // A token with no user is treated as an error. The throw happens before Carregando is set,
        // so the loading flag is left off.
        int idUsuarioAtual = SessionSettings.Usuario?.Id ?? throw new Exception();
        try
        {
            Carregando = true;
            var enumObservacoesCliente = await ObservacaoClienteServices.GetAll(CnpjCliente, token);
            // Checked right after the await because another load may have started while this one
            // was waiting.
            if (versao != _versaoCarga) return;

            
            ObservacoesCliente = enumObservacoesCliente
                .Select(x => new ObservacaoClienteListaItem(x, idUsuarioAtual))
                .OrderByDescending(x => x.Observacao.Data)
                .ToList();
        }
        finally
        {
            // Only the newest load turns the flag off. A slow older load therefore cannot hide the
            // loading indicator of a newer one.
            if (versao == _versaoCarga)
                Carregando = false;
        }
    }

    private async Task AdicionaObservacaoAsync()
    {
        if (VirtualDatabase == null || CnpjCliente == null || string.IsNullOrWhiteSpace(Observacao))
            return;

        if (SessionSettings.Token == null || SessionSettings.EhDemonstracao) //Usuário anonimo ou com plano DEMONSTRAÇÃO
        {
            new frmSolicitarOrcamento().ShowDialog(Application.Current.MainWindow);
            return;
        }

        // While this flag is true, BotaoAdicionarHabilitado is false.
        Adicionando = true;
        try
        {

            await AdicionaObservacao(CnpjCliente, Observacao.Trim());
            // The box is cleared and focus-based visibility reset before the reload, so the input
            // area resets while the list refreshes. If Create throws, none of this runs and the
            // exception reaches AdicionarObservacao_Click.
            Observacao = "";
            Adicionando = false;
            TextoEmFoco = false;
            await AtualizaAsync();

            // Raised only after the reload has finished, so handlers see the refreshed list.
            ObservacoesModificadas?.Invoke(this, EventArgs.Empty);

        }
        catch
        {
            throw;
        }
        finally
        {
            // Runs on failure too, so a failed request does not leave the button disabled.
            Adicionando = false;
        }
    }

    /// <summary>
    /// Each read of this property builds a new Command. A null parameter is ignored.
    /// </summary>
    public System.Windows.Input.ICommand EditarObservacaoCliente =>
        new Command(async (obs) =>
        {
            if (obs == null)
                return;

            var edicao = new Janelas.EditarObservacaoCliente(obs.Observacao.ToObservacaoCliente(), obs.AutorEhUsuarioAtual);
            edicao.ShowDialog(Application.Current.MainWindow);

            // The reload and the event happen only when the dialog reports that it saved a change.
            if (edicao.Atualizado)
            {
                await AtualizaAsync();
                ObservacoesModificadas?.Invoke(this, new EventArgs());
            }
        });


    /// <summary>
    /// Turns any failure from the add path into an error message box plus a log entry.
    /// </summary>
    private async void AdicionarObservacao_Click(object sender, RoutedEventArgs e)
    {
        try
        {
            await AdicionaObservacaoAsync();
        }
        catch (Exception ex)
        {
            MessageBox.Show(
                "Desculpe, não foi possível incluir a observação.\n\n" +
                "Verifique a sua conexão com a internet e tente novamente",
                "Erro ao incluir observação", MessageBoxButton.OK, MessageBoxImage.Error);
            Serilog.Log.Error(ex, "[Incluir observação de cliente]: Erro");
        }
    }

    private void Observacao_Focus(object sender, RoutedEventArgs e)
    {
        TextoEmFoco = true;
    }

    private void Observacao_LostFocus(object sender, RoutedEventArgs e)
    {
        // On losing focus, the focus flag stays true only while non-blank text remains.
        TextoEmFoco = !string.IsNullOrWhiteSpace(Observacao);
    }

    internal static async Task AdicionaObservacao(string cnpj, string observacao)
    {
        // Posts a non-private observation stamped with the current local time, using the session
        // token.
        await ObservacaoClienteServices.Create(new ObservacaoClienteRequest()
        {
            Privado = false,
            CNPJ = cnpj,
            Data = DateTime.Now,
            Observacao = observacao
        }, SessionSettings.Token ?? "");
    }

    public event PropertyChangedEventHandler? PropertyChanged;

    protected void OnPropertyChanged(string propertyName)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
}
