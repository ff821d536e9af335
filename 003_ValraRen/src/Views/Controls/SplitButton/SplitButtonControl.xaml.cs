/*
 * A user control with two click targets. Each routed click is raised again as its own plain event,
 * Click for the first and ClickSecondButton for the second, so hosts can subscribe without
 * touching the inner buttons. Its text and its two tooltips are dependency properties, so markup
 * can set or bind them, and each one defaults to null.
 */
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Controls.SplitButton
{
    /// <summary>
    /// Lógica interna para SplitButtonControl.xaml
    /// </summary>
    public partial class SplitButtonControl : UserControl, INotifyPropertyChanged
    {
        public static readonly DependencyProperty TextoProperty =
            DependencyProperty.Register("Texto", typeof(string), typeof(SplitButtonControl), new FrameworkPropertyMetadata(null));

        public string Texto
        {
            get => (string) GetValue(TextoProperty);
            set => SetValue(TextoProperty, value);
        }

        public static readonly DependencyProperty ToolTipBotao2Property =
            DependencyProperty.Register("ToolTipBotao2", typeof(object), typeof(SplitButtonControl), new FrameworkPropertyMetadata(null));

        /// <summary>
        /// This wrapper only writes; reading the value has to go through GetValue with
        /// ToolTipBotao2Property.
        /// </summary>
        public object ToolTipBotao2
        {
            set => SetValue(ToolTipBotao2Property, value);
        }

        public static readonly DependencyProperty ToolTipBotao1Property =
            DependencyProperty.Register("ToolTipBotao1", typeof(object), typeof(SplitButtonControl), new FrameworkPropertyMetadata(null));

        public object ToolTipBotao1
        {
            set => SetValue(ToolTipBotao1Property, value);
        }

        #region Construtor

        public SplitButtonControl()
        {
            InitializeComponent();
        }

        #endregion

        public event EventHandler Click;
        public event EventHandler ClickSecondButton;

        /// <summary>
        /// Passes the inner sender and the RoutedEventArgs on unchanged; when there are no
        /// subscribers, nothing happens.
        /// </summary>
        private void Button_Click(object sender, RoutedEventArgs e)
        {
            Click?.Invoke(sender, e);
        }

        /// <summary>
        /// Forwards the same way to ClickSecondButton, so the two targets stay independent.
        /// </summary>
        private void Button_Click_1(object sender, RoutedEventArgs e)
        {
            ClickSecondButton?.Invoke(sender, e);
        }

        #region INotifyPropertyChanged

        public event PropertyChangedEventHandler PropertyChanged;

        #endregion
    }
}
