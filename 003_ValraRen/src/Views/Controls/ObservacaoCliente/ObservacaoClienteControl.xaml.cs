/*
 * Shows the observations of the client identified by CnpjCliente and lets the user add or edit
 * them. Changing CnpjCliente or VirtualDatabase runs AtualizaAsync, which fetches every
 * observation through ObservacaoClienteServices with the session token and publishes them newest
 * first in ObservacoesCliente. The input text box serves as its own placeholder: the hint is
 * written into Text when the box is empty and unfocused, and removed on focus. Adding with Enter,
 * or a confirmed edit, reloads the list and then raises ObservacoesModificadas.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Services.ObservacaoCliente;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using ValraRen.Storages;
using ValraRen.Views.Janelas;
using ValraRen.VirtualDatabase.DataModel;
using Serilog;

namespace ValraRen.Views.Controls.ObservacaoCliente
{
    /// <summary>
    /// Interação lógica para ObservacaoClienteControl.xaml
    /// </summary>
    public partial class ObservacaoClienteControl : UserControl, INotifyPropertyChanged
    {
        public static readonly DependencyProperty CnpjClienteProperty =
           DependencyProperty.Register
           (
               nameof(CnpjCliente),
               typeof(string),
               typeof(ObservacaoClienteControl),
               new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnPropriedadeAlterada)
           );

        public static readonly DependencyProperty VirtualDatabaseProperty =
          DependencyProperty.Register
          (
              nameof(VirtualDatabase),
              typeof(Database),
              typeof(ObservacaoClienteControl),
              new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnPropriedadeAlterada)
          );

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
        /// Both dependency properties share this callback, so setting them one after the other
        /// starts two reloads, and the version counter in AtualizaAsync keeps only the newest.
        /// Because this is async void, any failure, including a missing session user, is caught and
        /// logged here.
        /// </summary>
        private static async void OnPropriedadeAlterada(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
        {
            try
            {
                if (dependencyObject is not ObservacaoClienteControl control) return;

                await control.AtualizaAsync();
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Painel de observações do cliente]: Erro");
            }
        }

        private List<ObservacaoClienteListaItem>? _observacoesCliente;

        public List<ObservacaoClienteListaItem>? ObservacoesCliente
        {
            get => _observacoesCliente;
            set
            {
                // Equals on lists compares references, and each load builds a new list, so every
                // load raises both notifications.
                if (Equals(_observacoesCliente, value)) return;

                _observacoesCliente = value;
                OnPropertyChanged(nameof(LegendaObservacoesVisivel));
                OnPropertyChanged(nameof(ObservacoesCliente));
            }
        }

        private bool _carregandoObservacoes;

        /// <summary>
        /// Incremented by each load that passes the early returns; a load compares its own copy
        /// with this field to learn whether a newer load has started since.
        /// </summary>
        private int _versaoCarregamento;

        public bool CarregandoObservacoes
        {
            get => _carregandoObservacoes;
            set
            {
                if (_carregandoObservacoes == value) return;

                _carregandoObservacoes = value;
                OnPropertyChanged(nameof(LegendaObservacoesVisivel));
                OnPropertyChanged(nameof(CarregandoObservacoes));
            }
        }

        /// <summary>
        /// True only after a load produced an empty list and no load is running; before the first
        /// load the list is null, so the hint stays hidden.
        /// </summary>
        public bool LegendaObservacoesVisivel => 
            ObservacoesCliente != null && 
            !ObservacoesCliente.Any() && 
            !CarregandoObservacoes;

        public event EventHandler? ObservacoesModificadas;

        public event PropertyChangedEventHandler? PropertyChanged;

        public ObservacaoClienteControl()
        {
            InitializeComponent();
        }

        protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        private async Task AtualizaAsync()
        {
            // The text box is reset before the early returns, so it is cleared even when nothing
            // can be loaded.
            AdicionarObservacaoTextBox.Text = "";
            AtualizaPlaceHolder();

            if (string.IsNullOrEmpty(CnpjCliente)|| VirtualDatabase == null) return;

            var token = SessionSettings.Token;

            if (token == null) return;

            // A token with no session user throws here, before the loading flag is set.
            var usuarioId = (SessionSettings.Usuario ?? throw new Exception()).Id;

            // Example: loads 1 and 2 start in quick succession; if load 1 finishes last, its
            // result is dropped at the check below and its finally leaves CarregandoObservacoes to
            // load 2.
            var versao = ++_versaoCarregamento;

            try
            {
                CarregandoObservacoes = true;
                var observacoes = await ObservacaoClienteServices.GetAll(CnpjCliente, token);
                if (versao != _versaoCarregamento) return;
                // Items receive the current user's id, which the edit command later reads back as
                // AutorEhUsuarioAtual.
                ObservacoesCliente = observacoes
                    .Select(x => new ObservacaoClienteListaItem(x, usuarioId))
                    .OrderByDescending(x => x.Observacao.Data)
                    .ToList();
            }
            finally
            {
                if (versao == _versaoCarregamento)
                    CarregandoObservacoes = false;
            }
        }

        private async void AdicionarObservacao_KeyDown(object sender, KeyEventArgs e)
        {
            if (VirtualDatabase == null || CnpjCliente == null) return;

            try
            {
                if (e.Key == Key.Enter)
                {
                    // Without a token or in demonstration mode nothing is saved; the
                    // frmSolicitarOrcamento dialog opens instead.
                    if (SessionSettings.Token == null || SessionSettings.EhDemonstracao)
                    {
                        new frmSolicitarOrcamento().ShowDialog(Application.Current.MainWindow);
                        return;
                    }

                    var controle = sender as TextBox;

                    if (controle == null)
                        return;

                    if (string.IsNullOrWhiteSpace(controle.Text))
                        return;

                    await SalvarObservacao(CnpjCliente, controle.Text.Trim());

                    controle.Text = "";
                    // The event fires only after both the save and the reload succeed; a failure
                    // jumps to the error box and raises nothing.
                    await AtualizaAsync();

                    ObservacoesModificadas?.Invoke(this, EventArgs.Empty);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show("Desculpe, não foi possível incluir a observação.\n\n" +
                    "Verifique a sua conexão com a internet e tente novamente", "Erro ao incluir observação", MessageBoxButton.OK, MessageBoxImage.Error);
                Log.Error(ex, "[Incluir observação de cliente]: Erro");
            }
        }

        private void AtualizaPlaceHolder()
        {
            // While focused the box is left alone, so the placeholder never overwrites what the
            // user is typing.
            if (AdicionarObservacaoTextBox.IsFocused)
                return;

            if (AdicionarObservacaoTextBox.Text.Trim() == "")
            {
                AdicionarObservacaoTextBox.Text = "Adicionar observação";
            }
        }

        private void AdicionarObservacao_Focus(object sender, RoutedEventArgs e)
        {
            var control = sender as TextBox;

            if (control == null)
                return;

            // Only the exact placeholder text is cleared, so real content survives a focus change.
            if (control.Text == "Adicionar observação")
            {
                control.Text = "";
            }
        }

        private void AdicionarObservacao_LostFocus(object sender, RoutedEventArgs e)
        {
            AtualizaPlaceHolder();
        }

        internal static async Task SalvarObservacao(string cnpj, string observacao)
        {
            // New observations are always public and dated with the local clock; a missing token
            // is sent as an empty string.
            await ObservacaoClienteServices.Create(new ObservacaoClienteRequest
            {
                Privado = false,
                CNPJ = cnpj,
                Data = DateTime.Now,
                Observacao = observacao
            }, SessionSettings.Token ?? "");
        }

        /// <summary>
        /// Each read builds a new command. The list reloads and the event fires only when the
        /// dialog reports a change.
        /// </summary>
        public ICommand EditarObservacaoCliente => new Command<ObservacaoClienteListaItem>(async (ObservacaoClienteListaItem obs) =>
        {
            if (obs == null) return;

            var janela = new ValraRen.Views.Janelas.EditarObservacaoCliente(obs.Observacao.ToObservacaoCliente(), obs.AutorEhUsuarioAtual);
            janela.ShowDialog(Application.Current.MainWindow);

            if (janela.Atualizado)
            {
                await AtualizaAsync();
                ObservacoesModificadas?.Invoke(this, EventArgs.Empty);
            }
        });
    }
}
