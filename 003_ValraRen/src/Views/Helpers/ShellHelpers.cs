using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Windows;
using System.Windows.Input;
using System.Windows.Interop;

namespace ValraRen.Helpers
{
    /// <summary>
    /// A command with a parameter of type T (the list items' "edit" command).
    /// </summary>
    public class Command<T>(Action<T> executar, Func<T, bool>? podeExecutar = null) : ICommand
    {
        public event EventHandler? CanExecuteChanged
        {
            add => CommandManager.RequerySuggested += value;
            remove => CommandManager.RequerySuggested -= value;
        }

        public bool CanExecute(object? parameter) => podeExecutar == null || parameter is T p && podeExecutar(p);

        public void Execute(object? parameter)
        {
            if (parameter is T p)
                executar(p);
        }
    }

    /// <summary>
    /// The name the settings screens give to Command.
    /// </summary>
    public class RelayCommand(Action executar) : Command(executar);

    public class RelayCommand<T>(Action<T> executar) : Command<T>(executar);

    /// <summary>
    /// Base of the small view models that raise PropertyChanged by hand.
    /// </summary>
    public abstract class NotifyBase : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler? PropertyChanged;

        protected void Notify(string propriedade) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propriedade));
    }

    /// <summary>
    /// A window without the minimize box (the filter and e-mail windows, which belong to the main window).
    /// </summary>
    public class WindowNoMinimize : Window
    {
        private const int GWL_STYLE = -16;
        private const int WS_MINIMIZEBOX = 0x20000;

        [DllImport("user32.dll")]
        private static extern int GetWindowLong(IntPtr hWnd, int nIndex);

        [DllImport("user32.dll")]
        private static extern int SetWindowLong(IntPtr hWnd, int nIndex, int dwNewLong);

        protected override void OnSourceInitialized(EventArgs e)
        {
            base.OnSourceInitialized(e);
            var handle = new WindowInteropHelper(this).Handle;
            SetWindowLong(handle, GWL_STYLE, GetWindowLong(handle, GWL_STYLE) & ~WS_MINIMIZEBOX);
        }
    }
}

namespace ValraRen.Helpers.Extensions
{
    using System.Net.Mail;
    using System.Windows.Media;

    public static class WindowExtension
    {
        /// <summary>
        /// Shows the window as a dialog of its parent (kept above it and centred on it).
        /// </summary>
        public static bool? ShowDialog(this Window window, Window? parentWindow)
        {
            if (parentWindow != null && parentWindow != window && parentWindow.IsLoaded)
                window.Owner = parentWindow;
            return window.ShowDialog();
        }
    }

    public static class ShellStringExtensions
    {
        public static bool IsValidEmail(this string email)
        {
            if (string.IsNullOrWhiteSpace(email) || !email.Contains('@') || !email.Contains('.'))
                return false;

            try
            {
                return new MailAddress(email).Address == email;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// At least 6 characters, with a letter, a digit and a special character.
        /// </summary>
        public static bool EhSenhaValida(this string senha) =>
            senha.Length >= 6 && senha.Any(char.IsLetter) && senha.Any(char.IsDigit) && senha.Any(c => !char.IsLetterOrDigit(c));
    }

    public static class VisualTreeExtensions
    {
        public static IEnumerable<T> FindVisualChildren<T>(this DependencyObject pai) where T : DependencyObject
        {
            for (int i = 0; i < VisualTreeHelper.GetChildrenCount(pai); i++)
            {
                var filho = VisualTreeHelper.GetChild(pai, i);
                if (filho is T encontrado)
                    yield return encontrado;

                foreach (var neto in FindVisualChildren<T>(filho))
                    yield return neto;
            }
        }
    }
}
