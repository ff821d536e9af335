/*
 * Draws a count as a row of filled and empty markers out of a maximum. A change to either
 * Quantidade or QuantidadeMaxima calls one shared callback. That callback rebuilds the marker
 * list, the marker size and the reached flag from both current values.
 */
using PropertyChanged;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Linq;

namespace ValraRen.Views.Controls.CountProgress;

public partial class CountProgressControl : UserControl, INotifyPropertyChanged
{
    public static readonly DependencyProperty QuantidadeProperty = DependencyProperty.Register(nameof(Quantidade), typeof(int), typeof(CountProgressControl), new FrameworkPropertyMetadata(default(int), FrameworkPropertyMetadataOptions.None, OnPropriedadeChanged));

    public int Quantidade
    {
        get => (int)GetValue(QuantidadeProperty);
        set => SetValue(QuantidadeProperty, value);
    }

    public static readonly DependencyProperty QuantidadeMaximaProperty = DependencyProperty.Register(nameof(QuantidadeMaxima), typeof(int), typeof(CountProgressControl), new FrameworkPropertyMetadata(default(int), FrameworkPropertyMetadataOptions.None, OnPropriedadeChanged));

    public int QuantidadeMaxima
    {
        get => (int)GetValue(QuantidadeMaximaProperty);
        set => SetValue(QuantidadeMaximaProperty, value);
    }

    public IEnumerable<bool> Itens { get; private set; } = [];
    public double Tamanho { get; private set; }
    public bool Atingido { get; private set; }

    public event PropertyChangedEventHandler? PropertyChanged;

    private static void OnPropriedadeChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        (dependencyObject as CountProgressControl)?.OnQuantidadeChanged();
    }

    public CountProgressControl()
    {
        InitializeComponent();
    }

    private void OnQuantidadeChanged()
    {
        Itens = GetItens(Quantidade, QuantidadeMaxima);
        Tamanho = GetTamanho(QuantidadeMaxima);
        // True only on an exact match, so a Quantidade above the maximum fills every marker but
        // leaves this false.
        Atingido = Quantidade == QuantidadeMaxima;
    }

    internal static IEnumerable<bool> GetItens(int quantidade, int quantidadeMaxima)
    {
        // Lazy sequence of one flag per position, true below quantidade; 3 of 5 gives true, true,
        // true, false, false, a maximum of 0 gives none, and a negative maximum makes
        // Enumerable.Range throw.
        return Enumerable.Range(0, quantidadeMaxima).Select(posicao => posicao < quantidade);
    }

    /// <summary>
    /// Markers shrink as the maximum grows: below 10 they are 15, from 10 to 19 they are 10, and
    /// from 20 up they are 5, so a maximum of 12 gives 10.
    /// </summary>
    private double GetTamanho(int quantidadeMaxima)
    {
        if (quantidadeMaxima < 10)
        {
            return 15;
        }
        if (quantidadeMaxima < 20)
        {
            return 10;
        }
        return 5;
    }
}
