/*
 * A CheckBox used as a category header in the module menu. XAML binds to its dependency
 * properties: text, tooltip, icon, text brush, and the FilhoSelecionado and SetaExpansaoVisivel
 * flags. A left-button release anywhere on the control flips IsChecked. The class implements
 * INotifyPropertyChanged, but nothing here raises the event.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Controls.Primitives;
using PropertyChanged;

namespace ValraRen.Views.Controls.MenuModulos
{
    /// <summary>
    /// Interação lógica para TituloCategoria.xam
    /// </summary>
    public partial class TituloCategoria : CheckBox, INotifyPropertyChanged
    {

        public TituloCategoria()
        {
            InitializeComponent();
        }

        #region Dependency Properties

        /// <summary>
        /// Registered with a null default, so an unset Texto, tooltip, icon or brush reads as null.
        /// </summary>
        public static readonly DependencyProperty TextoProperty = DependencyProperty.Register("Texto", typeof(string), typeof(TituloCategoria), new FrameworkPropertyMetadata(null));
        public string Texto { get { return (string)GetValue(TextoProperty); } set { SetValue(TextoProperty, value); } }

        public static readonly DependencyProperty DescricaoToolTipProperty = DependencyProperty.Register("DescricaoToolTip", typeof(string), typeof(TituloCategoria), new FrameworkPropertyMetadata(null));
        public string DescricaoToolTip { get { return (string)GetValue(DescricaoToolTipProperty); } set { SetValue(DescricaoToolTipProperty, value); } }

        public static readonly DependencyProperty IconeProperty = DependencyProperty.Register("Icone", typeof(ImageSource), typeof(TituloCategoria), new FrameworkPropertyMetadata(null));
        public ImageSource Icone { get { return (ImageSource)GetValue(IconeProperty); } set { SetValue(IconeProperty, value); } }

        public static readonly DependencyProperty CorTextoProperty = DependencyProperty.Register("CorTexto", typeof(Brush), typeof(TituloCategoria), new FrameworkPropertyMetadata(null));
        public Brush CorTexto { get { return (Brush)GetValue(CorTextoProperty); } set { SetValue(CorTextoProperty, value); } }

        /// <summary>
        /// Both bool properties default to false until set.
        /// </summary>
        public static readonly DependencyProperty FilhoSelecionadoProperty = DependencyProperty.Register("FilhoSelecionado", typeof(bool), typeof(TituloCategoria), new FrameworkPropertyMetadata(false));
        public bool FilhoSelecionado { get { return (bool)GetValue(FilhoSelecionadoProperty); } set { SetValue(FilhoSelecionadoProperty, value); } }

        public static readonly DependencyProperty SetaExpansaoVisivelProperty = DependencyProperty.Register("SetaExpansaoVisivel", typeof(bool), typeof(TituloCategoria), new FrameworkPropertyMetadata(false));
        public bool SetaExpansaoVisivel { get { return (bool)GetValue(SetaExpansaoVisivelProperty); } set { SetValue(SetaExpansaoVisivelProperty, value); } }

        #endregion

        #region Properties

        #endregion

        #region Eventos da UI

        // Muda o estado do checkbox ao clicar em qualquer parte da UserControl
        private void UserControl_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            // Toggles true and false. A null (indeterminate) state stays null, so a click never
            // moves the box out of the indeterminate state through this handler.
            IsChecked = IsChecked != null ? !IsChecked.Value : null;
        }

        #endregion

        #region PropertyChanged

        /// <summary>
        /// Declared to satisfy INotifyPropertyChanged; the dependency properties notify bindings
        /// through their own mechanism.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

    }
}
