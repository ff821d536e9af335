using System.Windows;
using System.Windows.Controls;
using ValraRen.Model;
using ValraRen.Services;

namespace ValraRen.Views.Controls.MenuModulos
{
    /// <summary>
    /// The side menu of a tab: the categories of MenuModulosFactory (opened and closed as the
    /// preferences keep them) and their modules. Choosing a module raises ModuloSelecionado.
    /// </summary>
    public partial class MenuModulos : UserControl
    {
        public static readonly DependencyProperty CategoriasProperty = DependencyProperty.Register(
            nameof(Categorias), typeof(List<MenuModuloCategoria>), typeof(MenuModulos), new PropertyMetadata(null));

        public List<MenuModuloCategoria> Categorias
        {
            get => (List<MenuModuloCategoria>)GetValue(CategoriasProperty);
            private set => SetValue(CategoriasProperty, value);
        }

        public event EventHandler<ModuloSelecionadoEventArgs>? ModuloSelecionado;

        public MenuModulos()
        {
            InitializeComponent();
            Categorias = MenuModulosFactory.GetAll(Preferencias.GetPreferencias());
        }

        /// <summary>
        /// Marks the module as the chosen one and opens its category; with notificar the page is
        /// told, as if the user had chosen it.
        /// </summary>
        public void SetModuloSelecionado(eModulo modulo, bool notificar)
        {
            foreach (var categoria in Categorias)
            {
                var itens = categoria.Modulos.Concat(categoria.SubCategorias.SelectMany(s => s.Modulos)).ToList();
                foreach (var item in itens)
                    item.Selecionado = item.Modulo == modulo;

                categoria.FilhoSelecionado = itens.Any(i => i.Selecionado);
                if (categoria.FilhoSelecionado)
                {
                    categoria.Aberto = true;
                    foreach (var sub in categoria.SubCategorias.Where(s => s.Modulos.Any(i => i.Selecionado)))
                        sub.Aberto = true;
                }
            }

            if (notificar)
                ModuloSelecionado?.Invoke(this, new ModuloSelecionadoEventArgs(modulo));
        }

        private void Modulo_Click(object sender, RoutedEventArgs e)
        {
            if ((sender as FrameworkElement)?.DataContext is MenuModuloItem item)
                SetModuloSelecionado(item.Modulo, true);
        }
    }

    public class ModuloSelecionadoEventArgs(eModulo moduloSelecionado) : EventArgs
    {
        public eModulo ModuloSelecionado { get; } = moduloSelecionado;
    }
}
