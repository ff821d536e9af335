using System.Windows;

namespace ValraRen.Helpers;

//Necessário nos casos onde precisamos fazer um binding de um objeto flutuante, como um ContextMenu.
// <ContextMenu DataContext="{Binding PlacementTarget.DataContext, Source={RelativeSource Self}}">
//Para ver mais sobre esse bug, ver https://stackoverflow.com/questions/30487188/inside-an-itemtemplate-inside-a-datatemplate-how-do-i-bind-the-contextmenu
public class BindingProxy : Freezable
{
    #region Overrides of Freezable

    /// <summary>
    /// Freezable requires this override so WPF can create copies of the proxy.
    /// </summary>
    protected override Freezable CreateInstanceCore()
    {
        return new BindingProxy();
    }

    #endregion

    /// <summary>
    /// Because Freezable inherits the DataContext even outside the visual tree, a binding on Data
    /// can be read by floating elements through a StaticResource.
    /// </summary>
    public object Data
    {
        get { return GetValue(DataProperty); }
        set { SetValue(DataProperty, value); }
    }

    // Using a DependencyProperty as the backing store for Data.  This enables animation, styling, binding, etc...
    public static readonly DependencyProperty DataProperty =
        DependencyProperty.Register("Data", typeof(object), typeof(BindingProxy), new UIPropertyMetadata(null));
}
