/*
 * Is the final step: when it loads, it saves the collected request through MetaServices, and its
 * OK button sends the window the request that closes it. An edit is done as a replacement: a new
 * goal is created from the request, and only then is the old ID deleted. Any failure is logged and
 * reported in a message box.
 */
using ValraRen.Helpers.Extensions;
using ValraRen.Services.MetaServices;
using ValraRen.Storages;
using Serilog;
using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.NovaMeta
{
    public partial class SucessoView : UserControl, IEtapaNovaMeta, INotifyPropertyChanged
    {
        private MetaCreateRequest _meta;
        private int? _metaID;

        public eEtapa Etapa => eEtapa.Conclusao;

        public bool Carregando { get; set; }

        public string TextoSucesso { get; init; }

        public event PropertyChangedEventHandler PropertyChanged;
        public event EventHandler ProximaEtapaInvocada;
        public event EventHandler EtapaAnteriorInvocada;

        public SucessoView(MetaCreateRequest meta, int? metaID)
        {
            ArgumentNullExceptionExtensions.ThrowIfNullOrEmpty(meta);

            _meta = meta;
            _metaID = metaID;

            TextoSucesso = metaID != null
                ? "Parabéns, meta atualizada com sucesso!"
                : "Parabéns, meta criada com sucesso!";
            InitializeComponent();
        }

        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                Carregando = true;

                // A missing token throws into the catch below, so nothing is saved and the error
                // dialog appears.
                var token = SessionSettings.Token ?? throw new Exception("Token obrigatório");
                // Create runs before Delete, so a failed create leaves the old goal in place. A
                // failed Delete after a successful create is reported the same way, which is why
                // the message asks the user to check the goals screen.
                await MetaServices.Create(_meta, token);

                if (_metaID != null)
                    await MetaServices.Delete(_metaID.Value, token);

                Carregando = false;
                Log.Information("[Meta criada]: Sucesso");
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Meta criada]: Erro");
                MessageBox.Show($"Houve um erro ao salvar sua meta.\n\nVerifique na tela de metas se a mesma foi criada, ou tente novamente mais tarde.", "Erro ao salvar meta");
            }
        }

        private void BotaoOK_Click(object sender, RoutedEventArgs e) => ProximaEtapaInvocada?.Invoke(this, EventArgs.Empty);
    }
}
