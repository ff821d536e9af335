/*
 * Represents a single star whose on or off state is the bindable Ativa dependency property. Ativa
 * has no change callback, so the code here does nothing when it changes.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Controls.Rating;

/// <summary>
/// Interaction logic for Star.xaml
/// </summary>
public partial class Star : UserControl, INotifyPropertyChanged
{
    public static readonly DependencyProperty AtivaProperty =
        DependencyProperty.Register(nameof(Ativa), typeof(bool), typeof(Star), new FrameworkPropertyMetadata(default(bool)));

    public bool Ativa
    {
        get => (bool)GetValue(AtivaProperty);
        set => SetValue(AtivaProperty, value);
    }

    public event PropertyChangedEventHandler PropertyChanged;

    public Star()
    {
        InitializeComponent();
    }
}
