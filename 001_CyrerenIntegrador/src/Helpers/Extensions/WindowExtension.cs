/*
 * Sets the owner window first, then shows the window modally and returns the dialog's result.
 */
using System.Windows;

namespace Cyreren.Integrador.Helpers.Extensions
{
    public static class WindowExtension
    {
        public static bool? ShowDialog(this Window window, Window parentWindow)
        {
            window.Owner = parentWindow;
            return window.ShowDialog();
        }
    }
}
