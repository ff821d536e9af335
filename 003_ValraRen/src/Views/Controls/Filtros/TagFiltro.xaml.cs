/*
 * Shows one active filter as a clickable tag built from a TagFiltroParams. Setting Options
 * recomputes the title, tooltip, value list and whether the values fit inline; a null Options
 * leaves the previous state in place. Clicking the tag or its close control raises FiltroClicado
 * or FiltroRemovido, each carrying the filter's column type.
 */
using PropertyChanged;
using ValraRen.Controls.Filtros;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;
using static ValraRen.Controls.Filtros.TagFiltroParams;

namespace ValraRen.Views.Controls.Filtros;

public partial class TagFiltro : UserControl, INotifyPropertyChanged
{
    public static readonly DependencyProperty OptionsProperty = DependencyProperty.Register(nameof(Options), typeof(TagFiltroParams), typeof(TagFiltro), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnPropertyChanged));

    public TagFiltroParams Options
    {
        get => (TagFiltroParams)GetValue(OptionsProperty);
        set => SetValue(OptionsProperty, value);
    }

    public string TituloExibido { get; private set; } = string.Empty;
    public bool ExibeValores { get; private set; }
    public string ValorTooltip { get; private set; } = string.Empty;
    public List<string> Valores { get; private set; } = [];

    public event EventHandler<FiltroClicadoEventArgs>? FiltroClicado;
    public event EventHandler<FiltroClicadoEventArgs>? FiltroRemovido;
    public event PropertyChangedEventHandler? PropertyChanged;

    public TagFiltro()
    {
        InitializeComponent();
    }

    private static void
    OnPropertyChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs eventArgs)
    {
        ((TagFiltro)dependencyObject).Atualiza();
    }

    private void Atualiza()
    {
        if (Options == null) return;

        ValorTooltip = GetValorToolTip(Options.Valores);
        // Values fit inline when their concatenated length is at most 50 characters; "SP" and "RJ"
        // total 4, so the title is shown as given.
        var exibeValores = string.Join("", Options.Valores).Length <= 50;
        ExibeValores = exibeValores;
        TituloExibido = GetTituloExibido(exibeValores, Options.Titulo, Options.Valores.Count, Options.Tipo);
        Valores = Options.Valores;
    }

    private static string GetTituloExibido(bool exibeValores, string titulo, int quantidadeValores, Cyreren.Services.Model.Tipo tipo)
    {
        if (exibeValores) return titulo;
        // Otherwise the title is the count, formatted with group separators, followed by the
        // type's singular description for exactly one value or the plural one for any other count,
        // in lower case.
        return $"{quantidadeValores:N0} {(quantidadeValores == 1 ? tipo.DescricaoSingular : tipo.DescricaoPlural).ToLower()}";
    }

    public static string GetValorToolTip(List<string> valores)
    {
        if (valores == null) return "";

        var toolTip = "";

        // Up to eight values are listed in full, sorted.
        if (valores.Count <= 8)
        {
            toolTip = string.Join("\n", valores.OrderBy(v => v));
        }
        else
        {
            // This branch runs only with more than eight values, so five are kept; the first five
            // in input order are taken and then sorted. Twelve values give five lines, a blank
            // line and "...e mais 7".
            var itemsAExibir = valores.Count > 8 ? 5 : 8;
            var items = valores.Take(itemsAExibir).OrderBy(v => v);
            var quantidadeOmitidos = valores.Count - itemsAExibir;
            var textoExibicaoRestantes = $"...e mais {quantidadeOmitidos:N0}";
            toolTip = string.Join("\n", items) + "\n\n" + textoExibicaoRestantes;
        }

        return toolTip;
    }

    private void Fechar_Click(object sender, RoutedEventArgs e)
    {
        if (Options == null) return;

        FiltroRemovido?.Invoke(this, new(Options.Tipo.TipoColuna));
        // Marking the routed event handled stops it bubbling to handlers on enclosing elements,
        // which would otherwise also react to this click.
        e.Handled = true;
    }

    private void Filtro_Click(object sender, RoutedEventArgs e)
    {
        if (Options == null) return;

        // Carries the same column type as removal, so listeners tell filters apart by TipoColuna.
        FiltroClicado?.Invoke(this, new(Options.Tipo.TipoColuna));
    }
}
