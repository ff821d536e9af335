/*
 * A tag display control that exposes its text through the bindable Texto dependency property and
 * raises Fechar when its button is clicked, letting whatever holds the tag react to the close
 * request.
 */
using System;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Controls.TextboxTags
{
    /// <summary>
    /// Lógica interna para TextTag.xam
    /// </summary>
    public partial class TextTag
    {
        
        public event EventHandler Fechar ;
        private static void PropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            
        }
         

        /// <summary>
        /// Registered with an empty-string default, so Texto reads "" rather than null until
        /// something sets it.
        /// </summary>
        public static readonly DependencyProperty TextoProperty = DependencyProperty.Register("Texto", typeof(string),
            typeof(TextTag), new PropertyMetadata("", PropertyChanged));


        public string Texto
        {
            get => (string)GetValue(TextoProperty);
            set => SetValue(TextoProperty, value);
        }


        public TextTag()
        {
            InitializeComponent();
            // Bindings without an explicit source resolve against this control, so its own
            // properties such as Texto are reachable from the XAML.
            DataContext = this;
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
           Fechar?.Invoke(this, EventArgs.Empty);
        }
    }
}
