/*
 * Shows a client's phone numbers and e-mail addresses, merged from the local client record, the
 * DadosReceita data and the GooglePlaceResult data. A change to any of the four dependency
 * properties runs Atualiza, which rebuilds the Telefones and Emails lists. Their setters then
 * raise PropertyChanged for the lists and for the derived flags SemTelefone, SemEmail and
 * PossuiContato that the XAML binds to. The commands open a mailto or WhatsApp link through the
 * shell and disable their button for two seconds. The copy commands and click handlers put values
 * on the clipboard.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using ValraRen.Model;
using ValraRen.Views.Modulos.Clientes.Clientes.Abas.Contato;
using ValraRen.Views.Modulos.Clientes.Clientes.Abas.Contato.DadosContato;

namespace Views.Modulos.Clientes.Clientes.Abas.Contato.DadosContato;

using PropertyChanged;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using Serilog;
using ICommand = System.Windows.Input.ICommand;

public partial class DadosContatoControl              : UserControl,
                                                        INotifyPropertyChanged
{
    /// <summary>
    /// Cliente, DadosReceita, GooglePlaceResult and Carregando all register the same change
    /// callback, so setting any of them from a binding rebuilds both contact lists; the callback is
    /// not raised when a value is set to what it already holds.
    /// </summary>
    public static readonly DependencyProperty ClienteProperty =
        DependencyProperty.Register(nameof(Cliente), typeof(Cliente), typeof(DadosContatoControl),
                                    new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None,
                                                                  OnPropriedadeAlterada));

    public Cliente Cliente
    {
        get => (Cliente)GetValue(ClienteProperty);
        set => SetValue(ClienteProperty, value);
    }

    public static readonly DependencyProperty DadosReceitaProperty =
        DependencyProperty.Register(nameof(DadosReceita), typeof(DadosReceita), typeof(DadosContatoControl),
                                    new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None,
                                                                  OnPropriedadeAlterada));

    public DadosReceita DadosReceita
    {
        get => (DadosReceita)GetValue(DadosReceitaProperty);
        set => SetValue(DadosReceitaProperty, value);
    }

    public static readonly DependencyProperty GooglePlaceResultProperty =
        DependencyProperty.Register(nameof(GooglePlaceResult), typeof(GooglePlaceResult), typeof(DadosContatoControl),
                                    new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None,
                                                                  OnPropriedadeAlterada));

    public GooglePlaceResult GooglePlaceResult
    {
        get => (GooglePlaceResult)GetValue(GooglePlaceResultProperty);
        set => SetValue(GooglePlaceResultProperty, value);
    }

    public static readonly DependencyProperty CarregandoProperty =
        DependencyProperty.Register(nameof(Carregando), typeof(bool), typeof(DadosContatoControl),
                                    new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.None,
                                                                  OnPropriedadeAlterada));

    public bool Carregando
    {
        get => (bool)GetValue(CarregandoProperty);
        set => SetValue(CarregandoProperty, value);
    }

    /// <summary>
    /// Static because WPF metadata callbacks must be static; it finds the control instance from the
    /// sender and ignores any other owner type.
    /// </summary>
    private static async void OnPropriedadeAlterada(DependencyObject dependencyObject,
                                                    DependencyPropertyChangedEventArgs e)
    {
        if (dependencyObject is not DadosContatoControl controle)
            return;
        controle.Atualiza();
    }

    /// <summary>
    /// Raised by hand for the list properties and the button flags, so bindings to the derived
    /// read-only flags refresh when a list is replaced.
    /// </summary>
    public event PropertyChangedEventHandler PropertyChanged;

    protected void OnPropertyChanged(string propertyName)
        => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));

    /// <summary>
    /// Start as empty lists so the getters and the copy handlers have something to enumerate before
    /// the first Atualiza.
    /// </summary>
    private List<DadoContato> _telefones = new List<DadoContato>();

    private List<DadoContato> _emails = new List<DadoContato>();

    /// <summary>
    /// DoNotNotify keeps the property-change weaver from adding its own notification, because this
    /// setter already raises the events for itself and its dependent flags.
    /// </summary>
    [DoNotNotify]
    public List<DadoContato> Telefones
    {
        get => _telefones;

        private set
        {
            // List equality is by reference, and Atualiza always builds new lists, so in practice
            // every Atualiza passes this check and raises all three notifications.
            if (Equals(_telefones, value))
                return;

            _telefones = value;

            OnPropertyChanged(nameof(SemTelefone));
            OnPropertyChanged(nameof(PossuiContato));
            OnPropertyChanged(nameof(Telefones));
        }
    }

    /// <summary>
    /// Stays false while Carregando is true, so an empty list during loading does not count as
    /// missing. Carregando changes also run Atualiza, which refreshes this flag through the
    /// Telefones setter.
    /// </summary>
    public bool SemTelefone => !Carregando && (Telefones is null || Telefones.Count == 0);

    [DoNotNotify]
    public List<DadoContato> Emails
    {
        get => _emails;

        // UI Notifications
        private set
        {
            if (Equals(_emails, value))
                return;

            _emails = value;

            OnPropertyChanged(nameof(SemEmail));
            OnPropertyChanged(nameof(PossuiContato));
            OnPropertyChanged(nameof(Emails));
        }
    }

    public bool SemEmail => !Carregando && (Emails is null || Emails.Count == 0);

    /// <summary>
    /// Unlike SemTelefone and SemEmail, this ignores Carregando and only checks whether either list
    /// has at least one entry.
    /// </summary>
    public bool PossuiContato => (Telefones is not null && Telefones.Count != 0)
                              || (Emails is not null && Emails.Count != 0);

    /// <summary>
    /// Bound to the e-mail button's enabled state; starts true and is cleared for two seconds after
    /// each click.
    /// </summary>
    private bool _enviarEmailHabilitado = true;

    public bool EnviarEmailHabilitado
    {
        get => _enviarEmailHabilitado;
        private set
        {
            if (_enviarEmailHabilitado == value)
                return;
            _enviarEmailHabilitado = value;
            OnPropertyChanged(nameof(EnviarEmailHabilitado));
        }
    }

    public ICommand EnviarEmail
    {
        get
        {
            // A new command is built on every read of the property; it takes the address to open
            // as its parameter.
            return new RelayCommand<string>(email =>
                                            {
                                                try
                                                {
                                                    EnviarEmailHabilitado = false;
                                                    // The continuation is not awaited: the method
                                                    // returns at once and the flag turns back to true
                                                    // about 2000 ms later.
                                                    Task
                                                       .Delay(2000)
                                                       .ContinueWith(t => (EnviarEmailHabilitado = true));

#pragma warning disable S4036
                                                    // UseShellExecute hands the mailto URI to the shell,
                                                    // which opens the default mail handler; without it,
                                                    // starting a URI would fail as if it were an
                                                    // executable path.
                                                    Process.Start(new ProcessStartInfo($"mailto:{email}")
                                                                  {
                                                                      UseShellExecute = true
                                                                  });
#pragma warning restore S4036
                                                    Log.Information("[Cliente]: Botão de e-mail clicado.", email);
                                                    TelemetriaStorage.RegistrarEvento("Cliente: Email clicado");
                                                }
                                                catch (Exception ex)
                                                {
                                                    // Any failure to start the handler is shown to the
                                                    // user and logged instead of propagating out of the
                                                    // command; the button stays disabled until the delay
                                                    // ends either way.
                                                    MessageBox.Show($"Erro ao enviar e-mail: {ex.Message}", "Erro",
                                                                    MessageBoxButton.OK, MessageBoxImage.Error);
                                                    Log.Error(ex, "Erro ao enviar e-mail.");
                                                }
                                            });
        }
    }

    private bool _enviarWhatsAppHabilitado = true;

    public bool EnviarWhatsAppHabilitado
    {
        get => _enviarWhatsAppHabilitado;
        private set
        {
            if (_enviarWhatsAppHabilitado == value)
                return;
            _enviarWhatsAppHabilitado = value;
            OnPropertyChanged(nameof(EnviarWhatsAppHabilitado));
        }
    }

    public ICommand EnviarWhatsApp
    {
        get
        {
            return new RelayCommand<string>(telefone =>
                                            {
                                                try
                                                {
                                                    EnviarWhatsAppHabilitado = false;
                                                    Task
                                                       .Delay(2000)
                                                       .ContinueWith(t => (EnviarWhatsAppHabilitado = true));

#pragma warning disable S4036
                                                    // The phone text is first turned into a WhatsApp
                                                    // link by FormatarTelefoneParaWhatsApp and then
                                                    // opened through the shell like the e-mail link.
                                                    Process.Start(new ProcessStartInfo(FormatarTelefoneParaWhatsApp(telefone))
                                                                  {
                                                                      UseShellExecute = true
                                                                  });
#pragma warning restore S4036
                                                    Log.Information("[Cliente]: Botão de WhatsApp clicado.", telefone);
                                                    TelemetriaStorage.RegistrarEvento("Cliente: WhatsApp clicado");
                                                }
                                                catch (Exception ex)
                                                {
                                                    MessageBox.Show($"Erro ao enviar mensagem no WhatsApp: {ex.Message}", "Erro",
                                                                    MessageBoxButton.OK, MessageBoxImage.Error);
                                                    Log.Error(ex, "Erro ao enviar mensagem no WhatsApp.");
                                                }
                                            });
        }
    }

    public static ICommand Copiar
    {
        get
        {
            // Static, so it can be bound without an instance; it copies the given string as-is and
            // then shows a confirmation box.
            return new RelayCommand<string>(valor =>
                                            {
                                                Clipboard.SetText(valor);
                                                MessageBox.Show($"Valor copiado para a área de transferência.",
                                                                "Copiado", MessageBoxButton.OK, MessageBoxImage.Information);
                                            });
        }
    }

    /// <summary>
    /// Local addresses come first, then the DadosReceita address if it is not already among them;
    /// null inputs simply contribute nothing.
    /// </summary>
    private static List<DadoContato> GetEmails(Cliente            cliente,
                                               DadosReceita dadosReceita)
    {
        var emails = new List<DadoContato>();
        if (cliente is not null && !string.IsNullOrEmpty(cliente.Email))
        {
            var emailsBanco = cliente.Email.ToLower().Split(';', ',', ' ').Select(x => x.Trim());
            emails.AddRange(emailsBanco.Select(x => new DadoContato
                                                    {
                                                        Valor  = x,
                                                        Origem = eOrigemDadoContato.Local,
                                                        Tipo   = eTipoDadoContato.Email
                                                    }));
        }

        if (dadosReceita is not null)
        {
            var emailReceita = dadosReceita.Email?.Trim().ToLower();
            if (!string.IsNullOrEmpty(emailReceita) && !emails.Any(x => x.Valor == emailReceita))
            {
                emails.Add(new DadoContato
                           {
                               Valor  = emailReceita,
                               Origem = eOrigemDadoContato.Receita,
                               Tipo   = eTipoDadoContato.Email
                           });
            }
        }

        // Drops the empty entries that consecutive separators leave behind, as in the example
        // above.
        return emails
              .Where(x => !string.IsNullOrEmpty(x.Valor))
              .ToList();
    }

    /// <summary>
    /// Loads the XAML; the lists stay empty until a dependency property changes or Atualiza is
    /// called.
    /// </summary>
    public DadosContatoControl() => InitializeComponent();

    /// <summary>
    /// Rebuilds both lists from the current property values; each assignment goes through the
    /// setters so the bound views are notified.
    /// </summary>
    public void Atualiza()
    {
        Telefones = GetTelefones(Cliente, DadosReceita, GooglePlaceResult);
        Emails    = GetEmails(Cliente, DadosReceita);
    }

    /// <summary>
    /// Splits one phone field on semicolons and commas, formats each piece and removes exact
    /// duplicates after formatting, so differently written copies of one number collapse.
    /// </summary>
    private static string[] GetTelefones(string telefone)
    {
#pragma warning disable MA0147
        string FormatarTelefone(string numero)
        {
            // Leading zeros are removed after keeping digits, so "011 3333-4444" becomes
            // "1133334444", ten digits.
            var digits = numero.RemoveNonNumeric().Replace(" ", "").TrimStart('0');

            // Ten digits are formatted as area code plus eight digits: 1133334444 becomes "11
            // 3333-4444"; eleven digits, such as 11987654321, become "11 98765-4321".
            if (digits.Length == 10)
                return Convert.ToUInt64(digits).ToString("00 0000-0000");
            if (digits.Length == 11)
                return Convert.ToUInt64(digits).ToString("00 00000-0000");
            // Any other length keeps the original text with parentheses turned into spaces and a
            // single pass collapsing double spaces: "(11)3333" becomes "11 3333". An empty piece
            // returns an empty string.
            return numero.Replace("(", " ")
                    .Replace(")", " ")
                    .Replace("  ", " ")
                    .Trim();
        }

#pragma warning restore MA0147
        return telefone.Split(';', ',')
                       .Select(FormatarTelefone)
                       .Distinct()
                       .ToArray();
    }

    /// <summary>
    /// Order matters: local numbers are added first, then DadosReceita numbers, then
    /// GooglePlaceResult numbers, and each later source skips numbers whose formatted Valor is
    /// already in the list, so the first source keeps the entry.
    /// </summary>
    private List<DadoContato> GetTelefones(Cliente      cliente,
                                           DadosReceita dadosReceita,
                                           GooglePlaceResult dadosInternet)
    {
        var telefones = new List<DadoContato>();

        if (cliente is not null && !string.IsNullOrEmpty(cliente.Telefone))
        {
            telefones.AddRange(GetTelefones(cliente.Telefone)
                              .Select(x => new DadoContato
                                           {
                                               Valor     = x,
                                               Origem    = eOrigemDadoContato.Local,
                                               Tipo      = eTipoDadoContato.Telefone
                                           }));
        }

        // Each string in dadosReceita.Telefones is split and formatted by the helper. The filter
        // only checks numbers already in the list, so a number repeated across DadosReceita
        // entries is not removed here.
        if (dadosReceita is not null)
        {
            // A API vomita todo tipo de telefone no formato errado, então filtramos já aqui
            var telefonesReceita = dadosReceita.Telefones
                                               .SelectMany(GetTelefones)
                                               .Where(x => !telefones.Any(y => y.Valor == x))
                                               .ToList();

            telefones.AddRange(telefonesReceita
                              .Select(x => new DadoContato
                                           {
                                               Valor     = x,
                                               Origem    = eOrigemDadoContato.Receita,
                                               Tipo      = eTipoDadoContato.Telefone
                                           }));
        }

        // Only runs when the place result and its Telefone are both non-null; the null-conditional
        // covers a null GooglePlaceResult.
        if (dadosInternet?.Telefone is not null)
        {
            // A API vomita todo tipo de telefone no formato errado, então filtramos já aqui
            var telefonesInternet = GetTelefones(dadosInternet.Telefone)
                                   .Where(x => !telefones.Any(y => y.Valor == x))
                                   .ToList();

            telefones.AddRange(telefonesInternet
                              .Select(x => new DadoContato
                                           {
                                               Valor     = x,
                                               Origem    = eOrigemDadoContato.Internet,
                                               Tipo      = eTipoDadoContato.Telefone
                                           }));
        }

        // Removes the empty strings that split pieces with no content produce, then applies
        // Distinct over the contact objects.
        return telefones
              .Where(x => !string.IsNullOrEmpty(x.Valor))
              .Distinct()
              .ToList();
    }

    private void CopiarTelefonesButton_Click(object sender, RoutedEventArgs e)
    {
        // Copies every phone Valor in list order, one per line; an empty list copies an empty
        // string.
        Clipboard.SetText(string.Join('\n', Telefones.Select(x => x.Valor)));
        MessageBox.Show($"Telefones copiados para a área de transferência.", "Telefones copiados",
                        MessageBoxButton.OK, MessageBoxImage.Information);
    }

    private void CopiarEmailsButton_Click(object sender, RoutedEventArgs e)
    {
        // Same as the phone handler but for the e-mail list.
        Clipboard.SetText(string.Join('\n', Emails.Select(x => x.Valor)));
        MessageBox.Show($"E-mails copiados para a área de transferência.", "E-mails copiados",
                        MessageBoxButton.OK, MessageBoxImage.Information);
    }

    /// <summary>
    /// Builds a WhatsApp link from free-form text: only digits are kept, and a leading plus sign
    /// (after whitespace) decides whether a country code is already present.
    /// </summary>
    internal static string FormatarTelefoneParaWhatsApp(string phoneNumber)
    {
        // Verifica se o número começa com o código do país (por exemplo, o +55 do Brasil)
        var possuiCodigoPais = phoneNumber.TrimStart().StartsWith('+');

        // Remover todos os caracteres que não sejam dígitos
        phoneNumber = new string(phoneNumber.Where(char.IsDigit).ToArray());

        // Without a plus sign the number is taken as Brazilian: "(11) 98765-4321" becomes
        // "+5511987654321"; with one, "+1 (555) 123" becomes "+1555123".
        if (!possuiCodigoPais)
        {
            // Assumindo que o código do país é o do Brasil (+55)
            phoneNumber = "+55" + phoneNumber;
        }
        else
        {
            phoneNumber = "+" + phoneNumber;
        }

        // Formatar a URL para o WhatsApp
        return $"https://wa.me/{phoneNumber}";
    }

}
