using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Helpers.Extensions;

public static class ScrollViewerExtensions
{
    /// <summary>
    /// Whether any part of the control lies inside the scroll viewer's visible area (the module
    /// screens load their map only once it scrolls into view).
    /// </summary>
    public static bool IsControlVisible(this ScrollViewer scrollViewer, FrameworkElement controle)
    {
        if (!controle.IsVisible || !scrollViewer.IsAncestorOf(controle))
            return false;

        var limites = controle.TransformToAncestor(scrollViewer)
            .TransformBounds(new Rect(0, 0, controle.ActualWidth, controle.ActualHeight));
        return limites.Bottom >= 0 && limites.Top <= scrollViewer.ViewportHeight
            && limites.Right >= 0 && limites.Left <= scrollViewer.ViewportWidth;
    }
}
