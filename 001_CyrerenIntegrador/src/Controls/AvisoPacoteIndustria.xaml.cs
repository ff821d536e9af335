/*
 * Offers an upgrade prompt. Its click handler opens an UpgradeView dialog for the control's Token,
 * with the application's main window passed to ShowDialog, and does nothing while Token is blank.
 */
using Cyreren.Integrador.Helpers.Extensions;
using Cyreren.Integrador.Views;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace Cyreren.Integrador.Controls
{
    /// <summary>
    /// Interaction logic for AvisoPacoteIndustria.xaml
    /// </summary>
    public partial class AvisoPacoteIndustria : UserControl, INotifyPropertyChanged
    {
        public string Token
        {
            get { return (string)GetValue(TokenProperty); }
            set { SetValue(TokenProperty, value); }
        }

        /// <summary>
        /// The default is null, so clicks are ignored until a binding or caller supplies a
        /// non-blank token.
        /// </summary>
        public static readonly DependencyProperty TokenProperty =
            DependencyProperty.Register("Token", typeof(string), typeof(AvisoPacoteIndustria), new FrameworkPropertyMetadata(null));

        #region Construtor
        public AvisoPacoteIndustria()
        {
            InitializeComponent();
        }


        #endregion

        #region Events
        public event PropertyChangedEventHandler PropertyChanged;
        #endregion

        #region Events Handlers
        private void VersaoIndustria_Click(object sender, RoutedEventArgs e)
        {
            // Null, empty or whitespace-only tokens return early, so no UpgradeView is created at
            // all.
            if (string.IsNullOrWhiteSpace(Token))
                return;

            new UpgradeView(Token).ShowDialog(Application.Current.MainWindow);
        }
        #endregion
    }
}
