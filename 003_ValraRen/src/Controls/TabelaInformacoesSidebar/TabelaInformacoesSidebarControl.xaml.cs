/*
 * Shows a list of TabelaItem entries through the Valores dependency property, and runs the
 * AcaoClick action of the item behind whichever button is clicked.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Controls.TabelaInformacoesSidebar;

public partial class TabelaInformacoesSidebarControl : UserControl, INotifyPropertyChanged
{
    /// <summary>
    /// The default list is created once in the metadata, so every control that never sets Valores
    /// shares that same instance.
    /// </summary>
    public static readonly DependencyProperty ValoresProperty = DependencyProperty.Register(nameof(Valores), typeof(List<TabelaItem>), typeof(TabelaInformacoesSidebarControl), new FrameworkPropertyMetadata(new List<TabelaItem>()));

    public event PropertyChangedEventHandler? PropertyChanged;

    public List<TabelaItem> Valores
    {
        get
        {
            return (List<TabelaItem>)GetValue(ValoresProperty);
        }
        set
        {
            SetValue(ValoresProperty, value);
        }
    }

    public TabelaInformacoesSidebarControl()
    {
        InitializeComponent();
    }

    private void Botao_Click(object sender, RoutedEventArgs e)
    {
        // Expects a Button whose DataContext is a TabelaItem, and the casts throw otherwise; a
        // null AcaoClick is simply skipped.
        TabelaItem tabelaItem = (TabelaItem)((Button)sender).DataContext;
        Action? acaoClick = tabelaItem.AcaoClick;
        if (acaoClick != null)
        {
            acaoClick();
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
