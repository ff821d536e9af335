using System.Windows;
using ValraRen.Services;

[assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)]

namespace ValraRen
{
    /// <summary>
    /// The program. Besides the start (App.Inicio.cs) it carries the state every tab shares: whether
    /// the module menu is pinned and visible, and the current theme colour, each with its event.
    /// </summary>
    public partial class App : Application
    {
        public bool MenuFixado { get; private set; }
        public bool MenuVisivel { get; private set; } = true;

        public event EventHandler<MenuFixadoAlteradoEventArgs>? MenuFixadoChanged;
        public event EventHandler<MenuVisivelAlteradoEventArgs>? MenuVisivelChanged;
        public event EventHandler<eCorTema>? TemaAlterado;

        public void SetMenuFixado(bool menuFixado)
        {
            if (MenuFixado == menuFixado)
                return;

            MenuFixado = menuFixado;
            MenuFixadoChanged?.Invoke(this, new MenuFixadoAlteradoEventArgs(menuFixado));
        }

        public void SetMenuVisivel(bool menuVisivel)
        {
            if (MenuVisivel == menuVisivel)
                return;

            MenuVisivel = menuVisivel;
            MenuVisivelChanged?.Invoke(this, new MenuVisivelAlteradoEventArgs(menuVisivel));
        }

        public void InformarTemaAlterado(eCorTema tema)
        {
            TemaAlterado?.Invoke(this, tema);
        }
    }

    public class MenuFixadoAlteradoEventArgs(bool menuFixado) : EventArgs
    {
        public bool MenuFixado { get; } = menuFixado;
    }

    public class MenuVisivelAlteradoEventArgs(bool menuVisivel) : EventArgs
    {
        public bool MenuVisivel { get; } = menuVisivel;
    }
}
