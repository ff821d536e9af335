/*
 * Is the first wizard step: the user picks whether the goal counts value or client openings, shown
 * from and written back to the shared request. It offers only a next action.
 */
using ValraRen.Services.MetaServices;
using ValraRen.Storages;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.NovaMeta
{
    public partial class ObjetivoView : UserControl, IEtapaNovaMeta, INotifyPropertyChanged
    {
        private MetaCreateRequest _meta;
        public eEtapa Etapa => eEtapa.Objetivo;
        public bool PermiteValor { get; private set; }

        public event PropertyChangedEventHandler PropertyChanged;

        public ObjetivoView(MetaCreateRequest meta)
        {
            _meta = meta;
            // False when no user is in session or the user may not see values.
            PermiteValor = SessionSettings.Usuario?.PermiteVisualizarValor ?? false;
            InitializeComponent();
        }

        public event EventHandler EtapaAnteriorInvocada;
        public event EventHandler ProximaEtapaInvocada;

        private void BotaoAvancar_Click(object sender, RoutedEventArgs e)
        {
            AtualizarMeta();
            ProximaEtapaInvocada?.Invoke(this, EventArgs.Empty);
        }

        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Restores the stored choice on load, so an edited goal or a returning user sees it;
            // any Tipo other than Valor checks RadioAbertura.
            if (_meta.Tipo == eTipoMeta.Valor)
                RadioValor.IsChecked = true;
            else
                RadioAbertura.IsChecked = true;
        }

        private void AtualizarMeta()
        {
            // Anything but RadioValor checked is saved as AberturaClientes.
            _meta.Tipo = RadioValor.IsChecked.Value ? eTipoMeta.Valor : eTipoMeta.AberturaClientes;
        }
    }
}
