/*
 * Holds the view state of an activity dashboard: the control on display, whether the settings
 * panel is visible and whether full-screen mode is on. Each setter raises PropertyChanged only on
 * a real change. AtualizarDashboard asks the current control to refresh itself.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows.Controls;
using ValraRen.Views.Modulos.AberturasEPerdas.Dashboard.Visualizacoes;

namespace ValraRen.Views.Modulos.AberturasEPerdas.Dashboard
{
    public class DashboardAtividadeViewModel : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        private UserControl dashboard;
        public UserControl Dashboard
        {
            get { return dashboard; }
            set
            {
                // Assigning the same control again raises no notification.
                if (Equals(dashboard, value))
                {
                    return;
                }
                dashboard = value;
                OnPropertyChanged();
            }
        }

        private bool painelConfiguracoesVisivel;
        public bool PainelConfiguracoesVisivel
        {
            get { return painelConfiguracoesVisivel; }
            set
            {
                if (painelConfiguracoesVisivel == value)
                {
                    return;
                }

                painelConfiguracoesVisivel = value;
                OnPropertyChanged();
            }
        }

        private bool telaCheia;

        public bool TelaCheia
        {
            get { return telaCheia; }
            set
            {
                if (telaCheia == value)
                {
                    return;
                }

                telaCheia = value;
                OnPropertyChanged();
            }
        }

        public DashboardAtividadeViewModel()
        { }

        public async Task AtualizarDashboard()
        {
            // A null Dashboard, or a control without IVisualizacaoAtividade, makes the cast yield
            // null, so nothing is refreshed.
            var visualizacaoAtividade = Dashboard as IVisualizacaoAtividade;

            if (visualizacaoAtividade == null)
                return;

            await visualizacaoAtividade.AtualizaAsync();
        }

        /// <summary>
        /// CallerMemberName fills in the calling setter's name, for example "TelaCheia".
        /// </summary>
        protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
        {
            // The local copy keeps a subscriber that detaches after the null check from causing a
            // null call.
            var handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(propertyName));
            }
        }
    }
}
