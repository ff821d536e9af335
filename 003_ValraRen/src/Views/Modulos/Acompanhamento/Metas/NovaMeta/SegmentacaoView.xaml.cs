/*
 * Lets a value goal choose no segmentation, segmentation by filter, or per-user targets. The
 * radios are set from the request on load and written back before back or next is raised. The
 * window then reads that choice to pick the following step.
 */
using ValraRen.Services.MetaServices;
using ValraRen.Storages;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.NovaMeta
{
    public partial class SegmentacaoView : UserControl, IEtapaNovaMeta, INotifyPropertyChanged
    {
        private MetaCreateRequest _meta;
        public eEtapa Etapa => eEtapa.Segmentacao;
        /// <summary>
        /// True when Permissoes is null or empty.
        /// </summary>
        public bool PermiteMetaPorUsuario { get; init; }

        public event PropertyChangedEventHandler PropertyChanged;
        public event EventHandler EtapaAnteriorInvocada;
        public event EventHandler ProximaEtapaInvocada;

        public SegmentacaoView(MetaCreateRequest meta)
        {
            _meta = meta;
            // Goals per user are for the whole team: a user restricted by permissions sets none.
            PermiteMetaPorUsuario = !(SessionSettings.Permissoes?.Any() ?? false);
            InitializeComponent();
        }

        private void BotaoAvancar_Click(object sender, RoutedEventArgs e)
        {
            AtualizarMeta();
            ProximaEtapaInvocada?.Invoke(this, EventArgs.Empty);
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            switch(_meta.Segmentacao)
            {
                case eSegmentacaoMeta.Nenhuma:
                    RadioGeral.IsChecked = true;
                    break;
                case eSegmentacaoMeta.PorUsuario:
                    RadioUsuario.IsChecked = true;
                    break;
                // PorFiltro and any other value land here and check RadioFiltro.
                default:
                    RadioFiltro.IsChecked = true;
                    break;
            }
        }

        private void AtualizarMeta()
        {
            // Radios are tested in order, RadioGeral then RadioUsuario; anything else is saved as
            // PorFiltro.
            _meta.Segmentacao = RadioGeral.IsChecked.Value ? eSegmentacaoMeta.Nenhuma : RadioUsuario.IsChecked.Value ? eSegmentacaoMeta.PorUsuario : eSegmentacaoMeta.PorFiltro;
        }

        private void BotaoVoltar_Click(object sender, RoutedEventArgs e)
        {
            // Going back also saves the choice, so returning here restores it.
            AtualizarMeta();
            EtapaAnteriorInvocada?.Invoke(this, EventArgs.Empty);
        }
    }
}
