/*
 * Settings menu control that exposes its entries as Itens, filled by GetMenuItens when the field
 * initialises. It also exposes the current entry as the dependency property ItemSelecionado, so a
 * parent can bind to the selection. SelecionarItem changes the selection in code by setting
 * MenuControle.SelectedIndex.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace ValraRen.Views.Configuracoes.Menu
{
    /// <summary>
    /// Interação lógica para MenuControl.xam
    /// </summary>
    public partial class MenuControl : UserControl, INotifyPropertyChanged
    {
        /// <summary>
        /// A dependency property so it can be a binding target. Its default is the default struct,
        /// whose Texto is null.
        /// </summary>
        public static readonly DependencyProperty ItemSelecionadoProperty =
            DependencyProperty.Register(nameof(ItemSelecionado), typeof(MenuItem), typeof(MenuControl), new FrameworkPropertyMetadata(default(MenuItem)));

        /// <summary>
        /// Field initializers run before the constructor body, so the list exists before
        /// InitializeComponent sets up bindings.
        /// </summary>
        private List<MenuItem> _itens = GetMenuItens();
        public List<MenuItem> Itens
        {
            get => _itens;
            set
            {
                // List equality is by reference, so a new list with the same items still raises
                // PropertyChanged.
                if (Equals(_itens, value)) return;

                _itens = value;
                OnPropertyChanged();
            }
        }

        public MenuItem ItemSelecionado
        {
            get => (MenuItem)GetValue(ItemSelecionadoProperty);
            set => SetValue(ItemSelecionadoProperty, value);
        }

        public MenuControl()
        {
            InitializeComponent();
        }

        public void SelecionarItem(int index)
        {
            MenuControle.SelectedIndex = index;
        }

        public event PropertyChangedEventHandler? PropertyChanged;

        protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
        {
            OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
        }

        protected virtual void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
        {
            PropertyChanged?.Invoke(this, eventArgs);
        }
    }

    /// <summary>
    /// Declared in this namespace, so inside it the name MenuItem means this struct rather than the
    /// WPF MenuItem imported by the using directive.
    /// </summary>
    public struct MenuItem
    {
        public required string Texto { get; init; }
        public eTipoPaginaPreferencias TipoPagina { get; init; }
        public ImageSource? Icone { get; set; }
    }
}
