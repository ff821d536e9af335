/*
 * Loads the goals that MetasControl returns, turns each into a MetaAndamento with its progress on
 * the local database, and shows them as expandable sections of cards. On load, Atualiza fills
 * _metas and then ExibeSecoes rebuilds the panel: GetSecoes splits the goals by deadline status,
 * and CriaCartao builds a card for each goal. The two combo boxes only change _exibir or
 * _visualizacao and rebuild from the cached _metas, without calling the API again. Card events for
 * delete, edit and full screen call back into this view, and a successful delete or save reloads
 * everything through Atualiza.
 */
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Serilog;
using ValraRen.Model;
using ValraRen.Services.MetaServices;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Modulos.Acompanhamento.Dia.Blocos.Metas;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Andamento;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Controls;
using ValraRen.Views.Modulos.Acompanhamento.Metas.Factories;
using ValraRen.Views.Modulos.Acompanhamento.Metas.NovaMeta;
using IMetaCompletaControl = Views.Modulos.Acompanhamento.Metas.Controls.IMetaCompletaControl;

namespace ValraRen.Views.Modulos.Acompanhamento.Metas
{
    /// <summary>
    /// The goals module (eModulo.Metas): every goal of the company with its progress, in sections
    /// (in progress, future, recently finished, older), in full or compact cards; creates, edits
    /// and deletes goals through the goals API (MetaServices) and the new-goal wizard.
    /// </summary>
    public partial class MetasView : UserControl, IModulo, INotifyPropertyChanged
    {
        /// <summary>Goals finished at most this many days ago are "recently finished".</summary>
        private const int DiasFinalizadasRecentemente = 30;

        private readonly Database _virtualDatabase;
        /// <summary>
        /// Last loaded goals; ExibeSecoes always reads from here, so changing the view options
        /// re-sorts existing data instead of reloading it.
        /// </summary>
        private List<MetaAndamento> _metas = [];
        private eExibirMeta _exibir = eExibirMeta.EmAndamento;
        private eVisualizacaoMeta _visualizacao = eVisualizacaoMeta.Completa;

        public eModulo TipoModulo => eModulo.Metas;
        public string Nome => "Metas";
        /// <summary>
        /// Null when there is no running application, the resource is missing or it is not an
        /// ImageSource.
        /// </summary>
        public ImageSource? Icone => Application.Current?.TryFindResource("IconeMenuMeta") as ImageSource;
        public bool EstaProcessando { get; set; }
        public bool TelaGrande { get; set; }
        public double LarguraMinimaTelaGrande { get; set; } = 1200;
        public bool PermiteFiltros => true;
        public bool PermiteData => false;

        public List<ExibirItem> ItensExibir { get; } =
        [
            new ExibirItem { Exibir = eExibirMeta.EmAndamento, Descricao = "Em andamento e futuras" },
            new ExibirItem { Exibir = eExibirMeta.Todas, Descricao = "Todas" },
        ];

        public List<SecaoMeta> Secoes { get; private set; } = [];
        /// <summary>
        /// Uses the field keyword for storage; SetProperty raises PropertyChanged only when the
        /// text actually changes.
        /// </summary>
        public string Mensagem { get; private set => SetProperty(ref field, value); } = "";

        public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;
        public event EventHandler<NavegarModuloEventArgs>? NavegarParaModulo;
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosRapidosAlterados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs>? DataSelecionada;
        public event PropertyChangedEventHandler? PropertyChanged;

        public MetasView(Database virtualDatabase)
        {
            ArgumentNullException.ThrowIfNull(virtualDatabase);
            _virtualDatabase = virtualDatabase;
            InitializeComponent();
            // If these assignments raise SelectionChanged, IsLoaded is still false, so the
            // handlers only store the choice and build nothing.
            ComboExibir.SelectedIndex = 0;
            ComboVisualizacao.SelectedIndex = 0;
        }

        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            // Loaded can fire again when the control is re-added to the visual tree, and each time
            // the goals are fetched again before telemetry is recorded.
            await Atualiza();
            TelemetriaStorage.RegistrarEvento("Metas");
        }

        public async Task Atualiza()
        {
            EstaProcessando = true;
            Mensagem = "Carregando...";
            try
            {
                _metas = await CarregaMetas(_virtualDatabase);
                Mensagem = _metas.Count == 0 ? "Nenhuma meta cadastrada." : "";
            }
            catch (Exception ex)
            {
                // On failure the cached list is emptied so no stale cards stay on screen, and the
                // message replaces the empty-list text.
                Log.Error(ex, "[Metas]: Erro ao carregar");
                _metas = [];
                Mensagem = "Não foi possível carregar as metas.";
            }
            finally
            {
                EstaProcessando = false;
            }
            // Runs after both success and failure; with an empty list every section is dropped and
            // the panel is simply cleared.
            ExibeSecoes();
        }

        /// <summary>Every goal (demo goals in demonstration mode) with its progress on the current data.</summary>
        internal static async Task<List<MetaAndamento>> CarregaMetas(Database database)
        {
            // Goals are processed concurrently: each response picks its factory asynchronously,
            // then the progress calculation runs on the thread pool. If any one fails, WhenAll
            // throws and Atualiza shows the error message for the whole list.
            var metaResponses = await MetasControl.GetAllMetaResponses();
            var metas = await Task.WhenAll(metaResponses.Select(async metaResponse =>
            {
                var factory = await MetaAndamentoFactory.GetFactoryFromMetaResponse(metaResponse);
                return await Task.Run(() => factory.GetFromMetaResponse(metaResponse, database));
            }));
            // OrderBy with the goal itself as key uses the default comparer for MetaAndamento, so
            // the order comes from that type's own comparison.
            return metas.OrderBy(meta => meta).ToList();
        }

        /// <summary>
        /// Splits the goals into sections by where today falls in each goal's dates; with
        /// EmAndamento only the goals in progress and the future ones are shown.
        /// </summary>
        internal static List<SecaoMeta> GetSecoes(IEnumerable<MetaAndamento> metas, eExibirMeta exibir, DateOnly hoje)
        {
            // The in-progress and future sections are built for both display modes; empty ones are
            // removed at the end.
            var secoes = new List<SecaoMeta>
            {
                NovaSecao(eTipoSecaoMeta.EmAndamento, "Em andamento", metas.Where(m => m.StatusPrazo == eStatusPrazo.EmAndamento)),
                NovaSecao(eTipoSecaoMeta.Futuras, "Futuras", metas.Where(m => m.StatusPrazo == eStatusPrazo.NaoIniciado)),
            };
            if (exibir == eExibirMeta.Todas)
            {
                var finalizadas = metas.Where(m => m.StatusPrazo == eStatusPrazo.Finalizado).ToList();
                // The two filters are complementary, so each finished goal lands in exactly one
                // section. Example: a deadline 30 days before today gives Prazo + 30 == hoje and
                // counts as recent; at 31 days it goes to Antigas.
                secoes.Add(NovaSecao(eTipoSecaoMeta.FinalizadosRecentemente, "Finalizadas recentemente",
                    finalizadas.Where(m => m.Prazo.AddDays(DiasFinalizadasRecentemente) >= hoje)));
                secoes.Add(NovaSecao(eTipoSecaoMeta.Antigas, "Antigas",
                    finalizadas.Where(m => m.Prazo.AddDays(DiasFinalizadasRecentemente) < hoje)));
            }
            // Sections with no goals are left out, so the panel never shows an empty header.
            return secoes.Where(secao => secao.Metas!.Any()).ToList();

            static SecaoMeta NovaSecao(eTipoSecaoMeta tipo, string titulo, IEnumerable<MetaAndamento> metasSecao)
            {
                var lista = metasSecao.ToList();
                return new SecaoMeta
                {
                    Tipo = tipo,
                    Titulo = titulo,
                    Metas = lista,
                    DescricaoQuantidade = lista.Count == 1 ? "1 meta" : $"{lista.Count} metas",
                    Aberto = tipo != eTipoSecaoMeta.Antigas,
                };
            }
        }

        private void ExibeSecoes()
        {
            // Today comes from the local clock, so the recent and old split can shift at midnight
            // without a reload.
            Secoes = GetSecoes(_metas, _exibir, DateOnly.FromDateTime(DateTime.Today));
            PainelSecoes.Children.Clear();
            foreach (var secao in Secoes)
            {
                var cartoes = new WrapPanel();
                foreach (var meta in secao.Metas!)
                    cartoes.Children.Add(CriaCartao(meta, popup: false));

                PainelSecoes.Children.Add(new Expander
                {
                    Header = $"{secao.Titulo} ({secao.DescricaoQuantidade})",
                    IsExpanded = secao.Aberto,
                    Content = cartoes,
                });
            }
        }

        private FrameworkElement CriaCartao(MetaAndamento meta, bool popup)
        {
            // Compact view applies only inside the panel; the full-screen popup always gets a full
            // card so details are visible.
            if (_visualizacao == eVisualizacaoMeta.Compacta && !popup)
            {
                var compacta = new MetaCompacta { DataContext = meta, Content = meta.Nome };
                compacta.Click += (_, _) => AbreTelaCheia(meta);
                return compacta;
            }

            // Per-filter and per-user goals get their specialised cards; any other segmentation
            // falls back to the plain full card.
            FrameworkElement cartao = meta.Segmentacao switch
            {
                eSegmentacaoMeta.PorFiltro => new MetaCompletaFiltros(),
                eSegmentacaoMeta.PorUsuario => new MetaCompletaUsuarios(),
                _ => new MetaCompleta(),
            };
            cartao.DataContext = meta;

            // Unconditional cast: each of the three card types must implement IMetaCompletaControl
            // or this throws.
            var controle = (IMetaCompletaControl)cartao;
            controle.EhPopup = popup;
            controle.MetaExcluida += Meta_MetaExcluida;
            controle.MetaEditar += Meta_MetaEditar;
            // TelaCheia is subscribed per concrete type because each card class declares its own
            // event.
            switch (cartao)
            {
                case MetaCompleta completa: completa.TelaCheia += (_, e) => AbreTelaCheia(e.MetaAndamento); break;
                case MetaCompletaFiltros filtros: filtros.TelaCheia += (_, e) => AbreTelaCheia(e.MetaAndamento); break;
                case MetaCompletaUsuarios usuarios: usuarios.TelaCheia += (_, e) => AbreTelaCheia(e.MetaAndamento); break;
            }
            return cartao;
        }

        private void AbreTelaCheia(MetaAndamento meta)
        {
            // A new card is built for the dialog because a WPF element can have only one visual
            // parent, so the panel's card cannot be reused.
            var cartao = CriaCartao(meta, popup: true);
            var janela = new Window
            {
                Title = meta.Nome,
                Content = cartao,
                Owner = Window.GetWindow(this),
                WindowStartupLocation = WindowStartupLocation.CenterOwner,
                Width = 900,
                Height = 650,
            };
            ((IMetaCompletaControl)cartao).PopupFechado += (_, _) => janela.Close();
            // ShowDialog blocks until the window closes, either by the user or by the card's
            // PopupFechado event.
            janela.ShowDialog();
        }

        private async void Meta_MetaExcluida(object? sender, MetaExcluidaEventArgs e)
        {
            // Anything other than Yes cancels without calling the API.
            if (MessageBox.Show("Deseja excluir esta meta?", "Excluir meta", MessageBoxButton.YesNo) != MessageBoxResult.Yes)
                return;

            try
            {
                // A missing session token throws here and ends in the same error dialog as a
                // failed API call.
                var token = SessionSettings.Token ?? throw new Exception("Token obrigatório");
                await MetaServices.Delete(e.MetaID, token);
                Window.GetWindow(sender as DependencyObject)?.Close();
                await Atualiza();
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Metas]: Erro ao excluir");
                MessageBox.Show("Houve um erro ao excluir a meta.\n\nTente novamente mais tarde.", "Erro ao excluir meta");
            }
        }

        private async void Meta_MetaEditar(object? sender, MetaEditarEventArgs e)
        {
            var janela = new NovaMetaView(_virtualDatabase, e.MetaAndamento) { Owner = Window.GetWindow(this) };
            janela.ShowDialog();
            // The goal list is reloaded only when the wizard reports that a goal was saved;
            // cancelling leaves the current cards as they are.
            if (janela.MetaCriada)
                await Atualiza();
        }

        private async void BotaoNovaMeta_Click(object sender, RoutedEventArgs e)
        {
            var janela = new NovaMetaView(_virtualDatabase) { Owner = Window.GetWindow(this) };
            janela.ShowDialog();
            if (janela.MetaCriada)
                await Atualiza();
        }

        private void ComboExibir_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            if (ComboExibir.SelectedItem is not ExibirItem item)
                return;
            // Before load the choice is only stored, since the Loaded handler builds the sections
            // anyway.
            _exibir = item.Exibir;
            if (IsLoaded)
                ExibeSecoes();
        }

        private void ComboVisualizacao_SelectionChanged(object sender, SelectionChangedEventArgs e)
        {
            // Index 1 selects compact cards; any other index, including -1, falls back to full
            // cards.
            _visualizacao = ComboVisualizacao.SelectedIndex == 1 ? eVisualizacaoMeta.Compacta : eVisualizacaoMeta.Completa;
            if (IsLoaded)
                ExibeSecoes();
        }

        private void SetProperty<T>(ref T campo, T valor, [CallerMemberName] string? propriedade = null)
        {
            if (EqualityComparer<T>.Default.Equals(campo, valor))
                return;
            campo = valor;
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propriedade));
        }

        public void Dispose()
        {
        }
    }
}
