/*
 * Runs a step-by-step wizard that creates a goal, or replaces an existing one when built from a
 * MetaAndamento. Every step view gets the same MetaCreateRequest and writes its fields into it
 * before raising its back or next event, so entries survive moving between steps. The two handlers
 * read the current step's Etapa, plus the request's Tipo and Segmentacao, to choose the next view.
 * _metaID is set only in edit mode and is passed on to the name and final steps.
 */
using ValraRen.Services.MetaServices;
using ValraRen.Storages;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Andamento;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Extensions;
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas.NovaMeta
{
    public partial class NovaMetaView : Window, INotifyPropertyChanged
    {
        private MetaCreateRequest _novaMeta;
        /// <summary>
        /// Null for a new goal; otherwise the ID of the goal being edited, which SucessoView
        /// deletes after saving the replacement.
        /// </summary>
        private int? _metaID;
        private Database _virtualDatabase;

        /// <summary>
        /// Set to true only when the final step asks to go forward, so a wizard closed any other
        /// way leaves it false.
        /// </summary>
        public bool MetaCriada { get; set; }

        public IEtapaNovaMeta EtapaAtual { get; set; }
        /// <summary>
        /// Subscribes the window to the current step's back and next events. This has to run for
        /// each step assigned to EtapaAtual, or that step's buttons reach no handler.
        /// </summary>
        public void OnEtapaAtualChanged()
        {
            EtapaAtual.EtapaAnteriorInvocada += EtapaAtual_EtapaAnteriorInvocada;
            EtapaAtual.ProximaEtapaInvocada += EtapaAtual_ProximaEtapaInvocada;
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public NovaMetaView(Database virtualDatabase)
        {
            _virtualDatabase = virtualDatabase;
            _novaMeta = GetMetaEmBranco();

            EtapaAtual = new ObjetivoView(_novaMeta);
            InitializeComponent();
        }
        /// <summary>
        /// Edit mode copies the stored goal into a fresh request and keeps its ID.
        /// </summary>
        public NovaMetaView(Database virtualDatabase, MetaAndamento metaAndamento)
        {
            _virtualDatabase = virtualDatabase;
            _novaMeta = MetaCreateRequest.GetFromMetaAndamento(metaAndamento);
            _metaID = metaAndamento.ID;

            EtapaAtual = new ObjetivoView(_novaMeta);
            InitializeComponent();
        }

        /// <summary>
        /// Going back mirrors the forward branches. From Visibilidade it returns to Aberturas for
        /// client-opening goals, to ValoresFiltros for filter segmentation, and otherwise to Valor.
        /// From Nome, per-user goals return to ValoresUsuarios because they skipped Visibilidade.
        /// Objetivo and Conclusao have no case, so a back request there leaves the step unchanged.
        /// </summary>
        private void EtapaAtual_EtapaAnteriorInvocada(object sender, EventArgs e)
        {
            switch (EtapaAtual.Etapa)
            {
                case eEtapa.Periodo:
                    EtapaAtual = new ObjetivoView(_novaMeta);
                    break;
                case eEtapa.Segmentacao:
                    EtapaAtual = new PeriodoView(_novaMeta);
                    break;
                case eEtapa.Visibilidade:
                    if (_novaMeta.Tipo == eTipoMeta.AberturaClientes)
                        EtapaAtual = new AberturasView(_novaMeta, _virtualDatabase);
                    else if (_novaMeta.Segmentacao == eSegmentacaoMeta.PorFiltro)
                        EtapaAtual = new ValoresFiltrosView(_novaMeta, _virtualDatabase);
                    else
                        EtapaAtual = new ValorView(_novaMeta, _virtualDatabase);
                    break;
                case eEtapa.TipoFiltro:
                    EtapaAtual = new SegmentacaoView(_novaMeta);
                    break;
                case eEtapa.ValoresFiltros:
                    EtapaAtual = new TipoFiltroView(_novaMeta, _virtualDatabase);
                    break;
                case eEtapa.ValoresUsuarios:
                    EtapaAtual = new SegmentacaoView(_novaMeta);
                    break;
                case eEtapa.Valor:
                    EtapaAtual = new SegmentacaoView(_novaMeta);
                    break;
                case eEtapa.Aberturas:
                    EtapaAtual = new PeriodoView(_novaMeta);
                    break;
                case eEtapa.Nome:
                    EtapaAtual = _novaMeta.Segmentacao != eSegmentacaoMeta.PorUsuario ? (IEtapaNovaMeta)new VisibilidadeView(_novaMeta) : (IEtapaNovaMeta)new ValoresUsuariosView(_novaMeta, _virtualDatabase);
                    break;
            }
        }
        /// <summary>
        /// The forward path runs Objetivo, then Periodo. Non-value goals then go to Aberturas and
        /// value goals to Segmentacao, which branches to Valor, to TipoFiltro and then
        /// ValoresFiltros, or to ValoresUsuarios. Those branches meet again at Visibilidade or
        /// Nome.
        /// </summary>
        private void EtapaAtual_ProximaEtapaInvocada(object sender, EventArgs e)
        {
            switch (EtapaAtual.Etapa)
            {
                case eEtapa.Objetivo:
                    EtapaAtual = new PeriodoView(_novaMeta);
                    break;
                case eEtapa.Periodo:
                    EtapaAtual = _novaMeta.Tipo != eTipoMeta.Valor ? (IEtapaNovaMeta)new AberturasView(_novaMeta, _virtualDatabase) : (IEtapaNovaMeta)new SegmentacaoView(_novaMeta);
                    break;
                case eEtapa.Segmentacao:
                    // Any other Segmentacao value throws from inside this event handler.
                    EtapaAtual = _novaMeta.Segmentacao switch
                    {
                        eSegmentacaoMeta.Nenhuma => new ValorView(_novaMeta, _virtualDatabase),
                        eSegmentacaoMeta.PorFiltro => new TipoFiltroView(_novaMeta, _virtualDatabase),
                        eSegmentacaoMeta.PorUsuario => new ValoresUsuariosView(_novaMeta, _virtualDatabase),
                        _ => throw new Exception("Tipo de meta não suportada"),
                    };
                    break;
                case eEtapa.TipoFiltro:
                    EtapaAtual = new ValoresFiltrosView(_novaMeta, _virtualDatabase);
                    break;
                case eEtapa.ValoresFiltros:
                case eEtapa.Valor:
                case eEtapa.Aberturas:
                    EtapaAtual = new VisibilidadeView(_novaMeta);
                    break;
                case eEtapa.Visibilidade:
                case eEtapa.ValoresUsuarios:
                    EtapaAtual = new NomeView(_novaMeta, _metaID != null);
                    break;
                case eEtapa.Nome:
                    EtapaAtual = new SucessoView(_novaMeta, _metaID);
                    break;
                // This is the only place MetaCriada is set.
                case eEtapa.Conclusao:
                    MetaCriada = true;
                    Close();
                    break;
            }
        }
        /// <summary>
        /// The start is the day after UltimoDiaDoMes of today, and the end is UltimoDiaDoMes of
        /// that start. Restrito is true when the session has any permission and false when
        /// Permissoes is null. Since ?? binds tighter than ?:, Tipo is Valor only when a user
        /// exists and may see values.
        /// </summary>
        private MetaCreateRequest GetMetaEmBranco() => new MetaCreateRequest()
        {
            DataInicio = DateTime.Today.ToDateOnly().UltimoDiaDoMes().AddDays(1),
            DataFim = DateTime.Today.ToDateOnly().UltimoDiaDoMes().AddDays(1).UltimoDiaDoMes(),
            Nome = "",
            Restrito = SessionSettings.Permissoes?.Any() ?? false,
            Valor = 0,
            Tipo = SessionSettings.Usuario?.PermiteVisualizarValor ?? false ? eTipoMeta.Valor : eTipoMeta.AberturaClientes,
            Segmentacao = eSegmentacaoMeta.Nenhuma,
            TipoFiltro = Cyreren.Services.Model.eTipo.Produto
        };
        /// <summary>
        /// Sets JanelaFilhaVisivel while this dialog is open, and Window_Closing clears it. Both do
        /// nothing if the main window is not a frmMain.
        /// </summary>
        private void Window_SourceInitialized(object sender, EventArgs e)
        {
            if (!(Application.Current.MainWindow is frmMain mainWindow))
                return;

            mainWindow.JanelaFilhaVisivel = true;
        }

        private void Window_Closing(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (!(Application.Current.MainWindow is frmMain mainWindow))
                return;

            mainWindow.JanelaFilhaVisivel = false;
        }
    }
}
