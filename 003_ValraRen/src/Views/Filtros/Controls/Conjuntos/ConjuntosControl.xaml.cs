/*
 * Shows one saved filter set. When Parametros is assigned, the control loads that set by its ID
 * through ConjuntoFiltrosServices and groups its (type, value) pairs by type. It then exposes the
 * set's name plus one description/value entry per type. Assigning null clears both outputs. The
 * two buttons only forward clicks to the host: ConjuntoExcluido passes the original routed args,
 * while ConjuntoAplicado carries the current set's ID and is not raised when Parametros is null.
 */
using ValraRen.Services;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using PropertyChanged;

namespace ValraRen.Views.Filtros.Controls.Conjuntos;

/// <summary>
/// Event data for ConjuntoAplicado, carrying the ID of the set whose apply button was clicked.
/// </summary>
public class ConjuntoAplicadoEventArgs(Guid conjuntoID) : EventArgs
{
    public Guid ConjuntoID { get; set; } = conjuntoID;
}

/// <summary>
/// Lógica interna para ConjuntosControl.xaml
/// </summary>
public partial class ConjuntosControl : UserControl, INotifyPropertyChanged
{
    public ConjuntosControl()
    {
        InitializeComponent();
    }

    /// <summary>
    /// Registered with a change callback, so every new Parametros value, including null, rebuilds
    /// TextoSelecao and ConjuntoFiltrosValores.
    /// </summary>
    public static readonly DependencyProperty ParametrosProperty =
        DependencyProperty.Register(
            nameof(Parametros),
            typeof(ConjuntosParams),
            typeof(ConjuntosControl),
            new FrameworkPropertyMetadata(null, propertyChangedCallback: OnPropriedadeAlterada));

    public ConjuntosParams Parametros
    {
        get => (ConjuntosParams)GetValue(ParametrosProperty);
        set => SetValue(ParametrosProperty, value);
    }

    public string TextoSelecao { get; private set; } = string.Empty;

    /// <summary>
    /// Replaced by a new list on each Parametros change rather than edited in place.
    /// </summary>
    public List<ConjuntoFiltroValor> ConjuntoFiltrosValores { get; private set; } = [];

    private static void OnPropriedadeAlterada(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        (dependencyObject as ConjuntosControl)?.OnPropriedadeAlterada();
    }

    void OnPropriedadeAlterada()
    {
        if (Parametros == null)
        {
            TextoSelecao = "";
            ConjuntoFiltrosValores = [];
            return;
        }

        TextoSelecao = Parametros.NomeConjunto;

        ConjuntoFiltrosValores = GetConjuntoFiltroValores(Parametros.ConjuntoID, Parametros.DescricoesTipos);
    }

    /// <summary>
    /// Each distinct type becomes one entry. Its description is the count followed by the singular
    /// label (Item1) or plural label (Item2) in lower case, and its value is that type's values
    /// sorted and joined with ", ". Example: pairs (A,"x") and (A,"b") with labels ("Cor","Cores")
    /// give "2 cores" and "b, x". A type missing from descricoesTipos makes the dictionary indexer
    /// throw KeyNotFoundException.
    /// </summary>
    List<ConjuntoFiltroValor> GetConjuntoFiltroValores(Guid conjuntoID, Dictionary<eTipo, (string, string)> descricoesTipos)
    {
        // Carrega os filtros do conjunto e adapta no formato de classe utilizada pelo control.

        var conjunto = new ConjuntoFiltrosServices(Preferencias.GetPreferencias()).Get(conjuntoID);

        // A null set or a set with null Valores yields an empty list instead of failing in the
        // grouping below.
        if (conjunto?.Valores == null) return [];

        return conjunto.Valores
            .GroupBy(valor => valor.Item1, valor => valor.Item2)
            .Select(g => new { g, quantidadeValores = g.Count() })
            .Select(a => new { a, tipo = descricoesTipos[a.g.Key] })
            .Select(a => new ConjuntoFiltroValor(
                descricao: $"{a.a.quantidadeValores} {(a.a.quantidadeValores == 1 ? a.tipo.Item1 : a.tipo.Item2).ToLower()}",
                valor: string.Join(", ", a.a.g.OrderBy(x => x).Select(x => x))))
            .ToList();
    }

    private void ExcluirConjuntoFiltros_Click(object sender, RoutedEventArgs e)
    {
        ConjuntoExcluido?.Invoke(sender, e);
    }

    private void AplicarConjuntoFiltros_Click(object sender, RoutedEventArgs e)
    {
        // Without parameters there is no ID to report, so the click is ignored.
        if (Parametros == null) return;

        ConjuntoAplicado?.Invoke(sender, new ConjuntoAplicadoEventArgs(Parametros.ConjuntoID));
    }

    public event EventHandler? ConjuntoExcluido;
    public event EventHandler<ConjuntoAplicadoEventArgs>? ConjuntoAplicado;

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

public class ConjuntosParams
{
    public required Guid ConjuntoID { get; init; }
    public required string NomeConjunto { get; init; }
    public required Dictionary<eTipo, (string, string)> DescricoesTipos { get; init; }
}
