/*
 * Runs the visibility step of the goal wizard: two radio buttons choose between a restricted goal
 * (RadioEu) and one for everyone (RadioTodos). On load the radios reflect the request's Restrito
 * flag. Both navigation buttons write the choice back before raising their event.
 */
using ValraRen.Services.MetaServices;
using ValraRen.Storages;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.NovaMeta
{
    public partial class VisibilidadeView : UserControl, IEtapaNovaMeta, INotifyPropertyChanged
    {
        MetaCreateRequest _meta;

        bool acessoRestrito;

        public eEtapa Etapa => eEtapa.Visibilidade;

        public bool AcessoRestrito
        {
            get { return acessoRestrito; }
            private set { if (acessoRestrito == value) return; acessoRestrito = value; NotifyPropertyChanged(nameof(AcessoRestrito)); }
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public event EventHandler EtapaAnteriorInvocada;
        public event EventHandler ProximaEtapaInvocada;
        public VisibilidadeView(MetaCreateRequest meta)
        {
            _meta = meta;
            // True only when the session has at least one permission; a null list counts as false.
            AcessoRestrito = SessionSettings.Permissoes?.Any() ?? false;
            InitializeComponent();
        }

        void BotaoAvancar_Click(object sender, RoutedEventArgs e)
        {
            AtualizarMeta();
            ProximaEtapaInvocada?.Invoke(this, EventArgs.Empty);
        }

        void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Sets exactly one radio, so IsChecked on RadioEu has a value when AtualizarMeta reads
            // it later.
            if (_meta.Restrito)
            {
                RadioEu.IsChecked = true;
            }
            else
            {
                RadioTodos.IsChecked = true;
            }
        }

        void AtualizarMeta()
        {
            // Restrito is true exactly when "Eu" is selected; any other choice stores false.
            _meta.Restrito = RadioEu.IsChecked.Value;
        }

        void BotaoVoltar_Click(object sender, RoutedEventArgs e)
        {
            AtualizarMeta();
            EtapaAnteriorInvocada?.Invoke(this, EventArgs.Empty);
        }

        protected void NotifyPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
