/*
 * Builds the caption of a "select all" button from two bound values, a grammatical gender and a
 * count of visible filters, and forwards the button's click to the host through BotaoClicado. A
 * change to either dependency property reruns the same update, so the caption comes out the same
 * whatever order the two are set in. The caption stays empty until both values are non-null.
 */
using PropertyChanged;
using Cyreren.Services.Model;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Filtros.Controls;

/// <summary>
/// Lógica interna para SelecionarTudoControl.xaml
/// </summary>
public partial class SelecionarTudoControl : UserControl, INotifyPropertyChanged
{
    public SelecionarTudoControl()
    {
        InitializeComponent();
    }

    /// <summary>
    /// Gender of the noun being counted; it picks the article ending used in the caption.
    /// </summary>
    public static readonly DependencyProperty GeneroTipoProperty =
        DependencyProperty.Register
        (
            nameof(GeneroTipo),
            typeof(eGenero?),
            typeof(SelecionarTudoControl),
            new FrameworkPropertyMetadata(default(eGenero?), propertyChangedCallback: OnPropriedadeAlterada)
        );

    public eGenero? GeneroTipo
    {
        get => (eGenero?)GetValue(GeneroTipoProperty);
        set => SetValue(GeneroTipoProperty, value);
    }

    /// <summary>
    /// Number shown in parentheses in the caption; while it is null the caption stays empty.
    /// </summary>
    public static readonly DependencyProperty QuantidadeFiltrosVisiveisProperty =
        DependencyProperty.Register
        (
            nameof(QuantidadeFiltrosVisiveis),
            typeof(int?),
            typeof(SelecionarTudoControl),
            new FrameworkPropertyMetadata(default(int?), propertyChangedCallback: OnPropriedadeAlterada)
        );

    public int? QuantidadeFiltrosVisiveis
    {
        get => (int?)GetValue(QuantidadeFiltrosVisiveisProperty);
        set => SetValue(QuantidadeFiltrosVisiveisProperty, value);
    }

    private static void OnPropriedadeAlterada(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        (dependencyObject as SelecionarTudoControl)?.OnPropriedadeAlterada();
    }

    public string SelecionarTodosTexto { get; private set; } = string.Empty;

    bool selecionarFiltrosAtivado;
    /// <summary>
    /// Raises PropertyChanged only when the value actually changes, so assigning the same value
    /// again notifies no one.
    /// </summary>
    public bool SelecionarFiltrosAtivado
    {
        get => selecionarFiltrosAtivado;
        private set
        {
            if (selecionarFiltrosAtivado == value) return;
            selecionarFiltrosAtivado = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Raised with the original sender and routed args; the host decides what selecting everything
    /// means.
    /// </summary>
    public event EventHandler? BotaoClicado;

    private void MarcarTodos_Click(object sender, RoutedEventArgs e)
    {
        BotaoClicado?.Invoke(sender, e);
    }

    private void OnPropriedadeAlterada()
    {
        AtualizaBotaoSelecionarTodos();
    }

    private void AtualizaBotaoSelecionarTodos()
    {
        // Both inputs are required, so if either is null the caption is cleared rather than left
        // with partial text.
        if (GeneroTipo == null || QuantidadeFiltrosVisiveis == null)
        {
            SelecionarTodosTexto = "";
            return;
        }

        // Only Masculino takes "os"; any other gender value gets "as".
        var artigo = GeneroTipo == eGenero.Masculino ? "os" : "as";

        // N0 adds group separators and no decimals using the current culture. For example,
        // Feminino with 1234 gives "Selecionar todas (1,234)" or "(1.234)", depending on culture.
        SelecionarTodosTexto = $"Selecionar tod{artigo} ({QuantidadeFiltrosVisiveis:N0})";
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
