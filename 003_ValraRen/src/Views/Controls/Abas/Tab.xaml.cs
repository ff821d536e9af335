/*
 * The title, icon and selection properties pass through to a private TabViewModel that is the
 * control's DataContext, so the XAML reads them from it. Setting the selection also sets the
 * marker brush. FechaAba only hides the header after a fade and does not remove it from its
 * parent. The file also declares the event data that carries a height for the tabs area.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Animation;

namespace ValraRen.Views.Controls.Abas
{
    /// <summary>
    /// The header of one tab of TabsControl: title, icon and close button over a TabViewModel. A click
    /// raises AbaClicada, the close button AbaFechada; FechaAba fades the header out and then collapses it.
    /// </summary>
    public partial class Tab : UserControl
    {
        /// <summary>
        /// The view model is created with the control and never replaced, so the DataContext set in
        /// the constructor stays valid for the control's whole life.
        /// </summary>
        private readonly TabViewModel _vm = new();

        public event EventHandler? AbaClicada;
        public event EventHandler? AbaFechada;

        public IConteudoAba? ControleAssociado { get; set; }

        public string Titulo
        {
            get => _vm.Titulo;
            set => _vm.Titulo = value;
        }

        public ImageSource Icone
        {
            get => _vm.Icone;
            set => _vm.Icone = value;
        }

        public bool Selecionada
        {
            get => _vm.Selecionada;
            set
            {
                _vm.Selecionada = value;
                // A selected tab gets the "CorPadrao" resource as its marker brush and an
                // unselected tab gets a transparent one; FindResource throws if that resource
                // cannot be found.
                _vm.CorMarcador = value ? (Brush)Application.Current.FindResource("CorPadrao") : Brushes.Transparent;
            }
        }

        public Tab(string titulo)
        {
            InitializeComponent();
            DataContext = _vm;
            Titulo = titulo;
        }

        public void FechaAba()
        {
            // Only the target value 0 is given, so the fade starts from whatever the opacity is
            // now and lasts 150 ms.
            var animacao = new DoubleAnimation(0, TimeSpan.FromMilliseconds(150));
            // The header leaves the layout only after the fade ends; the animation then keeps
            // holding Opacity at 0.
            animacao.Completed += (s, e) => Visibility = Visibility.Collapsed;
            BeginAnimation(OpacityProperty, animacao);
        }

        private void Aba_MouseLeftButtonUp(object sender, MouseButtonEventArgs e)
        {
            AbaClicada?.Invoke(this, EventArgs.Empty);
        }

        private void Fechar_Click(object sender, RoutedEventArgs e)
        {
            // Marking the routed event handled keeps elements above the close button from also
            // handling this click.
            e.Handled = true;
            AbaFechada?.Invoke(this, EventArgs.Empty);
        }
    }

    public class TabsAreaHeightChangedEventArgs(double altura) : EventArgs
    {
        public double Altura { get; } = altura;
    }
}
