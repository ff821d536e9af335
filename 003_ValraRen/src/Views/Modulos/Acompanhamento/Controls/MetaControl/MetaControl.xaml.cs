using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Acompanhamento.Controls.MetaControl;

/// <summary>
/// Interaction logic for MetaControl.xaml
/// </summary>
public partial class MetaControl : UserControl
{
    /// <summary>
    /// This class only loads its XAML layout and adds no logic of its own.
    /// </summary>
    public MetaControl()
    {
        InitializeComponent();
    }
}
