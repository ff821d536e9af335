/*
 * A CheckBox used as a subcategory header in the module menu. It exposes text, icon, text brush
 * and an expansion-arrow flag as dependency properties for XAML binding, and has no tooltip or
 * child-selection property. A left-button release anywhere on the control flips IsChecked.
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
    /// Interação lógica para TituloSubCategoria.xam
    /// </summary>
    public partial class TituloSubCategoria : CheckBox, INotifyPropertyChanged
    {

        public TituloSubCategoria()
        {
            InitializeComponent();
        }

        #region Dependency Properties

        /// <summary>
        /// Defaults to null; the arrow flag below defaults to false.
        /// </summary>
        public static readonly DependencyProperty TextoProperty = DependencyProperty.Register("Texto", typeof(string), typeof(TituloSubCategoria), new FrameworkPropertyMetadata(null));
        public string Texto { get { return (string)GetValue(TextoProperty); } set { SetValue(TextoProperty, value); } }

        public static readonly DependencyProperty IconeProperty = DependencyProperty.Register("Icone", typeof(ImageSource), typeof(TituloSubCategoria), new FrameworkPropertyMetadata(null));
        public ImageSource Icone { get { return (ImageSource)GetValue(IconeProperty); } set { SetValue(IconeProperty, value); } }

        public static readonly DependencyProperty CorTextoProperty = DependencyProperty.Register("CorTexto", typeof(Brush), typeof(TituloSubCategoria), new FrameworkPropertyMetadata(null));
        public Brush CorTexto { get { return (Brush)GetValue(CorTextoProperty); } set { SetValue(CorTextoProperty, value); } }

        public static readonly DependencyProperty SetaExpansaoVisivelProperty = DependencyProperty.Register("SetaExpansaoVisivel", typeof(bool), typeof(TituloSubCategoria), new FrameworkPropertyMetadata(false));
        public bool SetaExpansaoVisivel { get { return (bool)GetValue(SetaExpansaoVisivelProperty); } set { SetValue(SetaExpansaoVisivelProperty, value); } }

        #endregion

        #region Properties

        #endregion

        #region Eventos da UI

        // Muda o estado do checkbox ao clicar em qualquer parte da UserControl
        private void UserControl_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            // True becomes false and false becomes true; a null state is kept as null.
            IsChecked = IsChecked != null ? !IsChecked.Value : null;
        }

        #endregion

        #region PropertyChanged

        /// <summary>
        /// Required by INotifyPropertyChanged but never raised by this class.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

    }
}
