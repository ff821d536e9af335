/*
 * Hosts a table of ItemValor entries supplied through the Itens dependency property, and turns
 * clicks on buttons in its rows into calls to that row item's AcaoClick action.
 * VisualizacaoVertical is a plain field-backed property whose changes are raised through
 * PropertyChanged so that bindings can react to it.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Controls.TabelaInformacoes;

public partial class TabelaInformacoesControl : UserControl, INotifyPropertyChanged
{
    public static readonly DependencyProperty ItensProperty = DependencyProperty.Register(nameof(Itens), typeof(List<ItemValor>), typeof(TabelaInformacoesControl), new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.None, OnItensChanged));

    private bool _visualizacaoVertical;

    public event PropertyChangedEventHandler? PropertyChanged;

    public bool VisualizacaoVertical
    {
        get
        {
            return _visualizacaoVertical;
        }
        set
        {
            // Assigning the current value again raises no notification.
            if (_visualizacaoVertical == value)
            {
                return;
            }
            _visualizacaoVertical = value;
            OnPropertyChanged(nameof(VisualizacaoVertical));
        }
    }

    public List<ItemValor> Itens
    {
        get
        {
            return (List<ItemValor>)GetValue(ItensProperty);
        }
        set
        {
            SetValue(ItensProperty, value);
        }
    }

    private static void OnItensChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        (dependencyObject as TabelaInformacoesControl)?.AtualizaItens();
    }

    public TabelaInformacoesControl()
    {
        InitializeComponent();
    }

    private void AtualizaItens()
    {
    }

    /// <summary>
    /// Handles clicks from buttons whose DataContext is the row's ItemValor. A sender that is not a
    /// Button, a DataContext of another type, or an item without AcaoClick is ignored without
    /// error.
    /// </summary>
    private void Botao_Click(object sender, RoutedEventArgs e)
    {
        Button? botao = sender as Button;
        if (botao == null)
        {
            return;
        }
        ItemValor? itemValor = botao.DataContext as ItemValor;
        if (itemValor != null)
        {
            Action? acaoClick = itemValor.AcaoClick;
            if (acaoClick != null)
            {
                acaoClick();
            }
        }
    }

    /// <summary>
    /// CallerMemberName supplies the calling member's name when no name is passed.
    /// </summary>
    protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
    {
        OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
    }

    protected virtual void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
    {
        PropertyChanged?.Invoke(this, eventArgs);
    }
}
