using System.Windows;
using System.Windows.Input;
using ValraRen.Helpers;
using ValraRen.Views.Controls.Abas;
using ValraRen.Views.Pagina;

namespace ValraRen.Views
{
    /// <summary>
    /// The tabs of the main window: TabsControl with the first PaginaView. Ctrl+Tab goes to the next
    /// tab, Ctrl+W closes the current one; the tab strip is the window's caption.
    /// </summary>
    public partial class frmMain
    {
        private TabsControl? _controleAbas;

        partial void IniciaAbas()
        {
            var abas = new TabsControl();
            _controleAbas = abas;
            Conteudo.Children.Insert(0, abas);
            abas.TabsAreaHeightChanged += (s, e) => System.Windows.Shell.WindowChrome.GetWindowChrome(this).CaptionHeight = abas.AlturaAreaTitulo;
            StateChanged += (s, e) => abas.EstaMaximizado = WindowState == WindowState.Maximized;
            abas.AdicionarAba(new PaginaView(true));

            InputBindings.Add(new KeyBinding(new Command(abas.SelecionaProximaAba), Key.Tab, ModifierKeys.Control));
            InputBindings.Add(new KeyBinding(new Command(abas.FecharAbaAtual), Key.W, ModifierKeys.Control));
        }

        partial void FechaAbas() => _controleAbas?.Dispose();
    }
}
