/*
 * Dialog that saves the filters currently held in the given Database as a new named filter set.
 * When the user clicks save, the name is checked against existing sets (trimmed, ignoring case),
 * and the current filters are checked so they do not repeat an existing set. A new set with a
 * fresh Guid is then stored through ConjuntoFiltrosServices and the window closes. Validation
 * failures show a warning and keep the window open; other errors are logged and reported
 * generically.
 */
using PropertyChanged;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services.Model;
using Serilog;
using System.Linq;
using System.Windows;
using System.ComponentModel.DataAnnotations;
using System;
using System.ComponentModel;
using System.Windows.Controls;

namespace ValraRen.Views.Filtros;

/// <summary>
/// Tela para criar um novo conjunto de filtros.
/// </summary>
public partial class NovoConjuntoFiltrosView : Window, INotifyPropertyChanged
{
    /// <summary>
    /// Source of the filters to save; it is read at click time, so whatever filters exist then are
    /// the ones stored.
    /// </summary>
    private readonly Database _virtualDatabase;

    /// <summary>
    /// AlsoNotifyFor makes each change to Nome also notify PossuiNome and BotaoSalvarHabilitado, so
    /// anything bound to them refreshes as the user types.
    /// </summary>
    [AlsoNotifyFor(nameof(BotaoSalvarHabilitado), nameof(PossuiNome))]
    public string Nome { get; set; } = string.Empty;
    public bool PossuiNome => !string.IsNullOrWhiteSpace(Nome);
    public bool BotaoSalvarHabilitado => PossuiNome;
    public bool Carregando { get; private set; }
    /// <summary>
    /// Set only after the set has been stored; it stays null if the window closes any other way,
    /// letting the caller tell a save from a cancel.
    /// </summary>
    public ConjuntoFiltros? ConjuntoCriado { get; private set; }

    public NovoConjuntoFiltrosView(Database database)
    {
        ArgumentNullException.ThrowIfNull(database);
        _virtualDatabase = database;
        
        InitializeComponent();
    }

    private void Window_Loaded(object sender, RoutedEventArgs e)
    {
        NomeText.Focus();
    }

    private void Salva_Click(object sender, RoutedEventArgs e)
    {
        Log.Information($"[Novo conjunto de filtros]: Criando conjunto '{Nome}'...");

        try
        {
            Carregando = true;

            // Runs before the filters are read; any rule it breaks surfaces as a
            // ValidationException handled below.
            Valida();

            var valores = _virtualDatabase.Filtros
                .Select(filtro => (filtro.Tipo, filtro.Valor))
                .ToList();

            // The name is trimmed before storage, matching the trimmed comparison in the
            // duplicate-name check.
            var conjunto = new ConjuntoFiltros(
                Guid.NewGuid(),
                Nome.Trim(),
                valores);

            new ConjuntoFiltrosServices(Preferencias.GetPreferencias())
                .Create(conjunto);

            Log.Information($"[Novo conjunto de filtros]: Conjunto '{Nome}' criado com sucesso");

            Carregando = false;

            // Assigned before Close so the caller can read the created set once the dialog
            // returns.
            ConjuntoCriado = conjunto;

            Close();
        }
        catch (ValidationException ex)
        {
            Carregando = false;

            // Validation messages are meant for the user, so they are shown as-is and not logged
            // as errors.
            MessageBox.Show(ex.Message, "Não foi possível salvar", MessageBoxButton.OK, MessageBoxImage.Exclamation);
        }
        catch (Exception ex)
        {
            // Any other failure, including one from the service, is logged with the exception
            // while the user sees only a generic message.
            Carregando = false;

            Log.Error(ex, $"[Novo conjunto de filtros]: Erro ao criar conjunto '{Nome}'");

            MessageBox.Show($"Erro ao criar conjunto de filtros", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
        }
    }

    void Valida()
    {
        if (JaExisteOutroConjuntoComMesmoNome())
        {
            throw new ValidationException($"Já existe outro conjunto de filtros de nome '{Nome}'.\n\nDigite outro nome para salvar.");
        }

        var conjuntoDuplicado = ObtemConjuntoDuplicado();

        if (conjuntoDuplicado != null)
        {
            throw new ValidationException($"Já existe outro conjunto com os mesmos filtros selecionados (nome do outro conjunto: '{conjuntoDuplicado}').\n\nVocê pode utilizá-lo ao invés de criar um novo.");
        }

        // Compares trimmed names with InvariantCultureIgnoreCase, so " Cores " and "cores" count
        // as the same name.
        bool JaExisteOutroConjuntoComMesmoNome()
        {
            return new ConjuntoFiltrosServices(Preferencias.GetPreferencias()).GetAll().Any(conjunto => conjunto.Nome.Trim().Equals(Nome.Trim(), StringComparison.InvariantCultureIgnoreCase));
        }
    }

    /// <summary>
    /// Returns the name of the first stored set whose number of values equals the number of current
    /// filters and whose every (type, value) pair appears among them. Order is ignored: current
    /// filters {(A,x),(B,y)} match a stored [(B,y),(A,x)]. Returns null when no set matches.
    /// </summary>
    string? ObtemConjuntoDuplicado()
    {
        var nome = new ConjuntoFiltrosServices(Preferencias.GetPreferencias()).GetAll().FirstOrDefault(conjunto =>
            conjunto.Valores.Count == _virtualDatabase.Filtros.Count()
            && conjunto.Valores.All(filtro => _virtualDatabase.Filtros.Any(f => f.Tipo == filtro.Item1 && f.Valor == filtro.Item2)))?.Nome;

        return nome ?? null;
    }

    #region INotifyPropertyChanged implementation

    public event PropertyChangedEventHandler? PropertyChanged;

    [global::System.CodeDom.Compiler.GeneratedCode("PropertyChanged.Fody", "4.1.0.0"), global::System.Diagnostics.DebuggerNonUserCode]
    protected void OnPropertyChanged([global::System.Runtime.CompilerServices.CallerMemberName] string? propertyName = null)
        => OnPropertyChanged(new global::System.ComponentModel.PropertyChangedEventArgs(propertyName));

    [global::System.CodeDom.Compiler.GeneratedCode("PropertyChanged.Fody", "4.1.0.0"), global::System.Diagnostics.DebuggerNonUserCode]
    protected virtual void OnPropertyChanged(global::System.ComponentModel.PropertyChangedEventArgs eventArgs)
        => PropertyChanged?.Invoke(this, eventArgs);
    #endregion
}
