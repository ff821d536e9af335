/*
 * Hosts one tab's page: when loaded it creates its own virtual database, applies any initial
 * filters and period, follows that database's update events and shows one module view at a time.
 * The module comes from the module menu, the initial module given to the constructor, or the
 * preferred module in the preferences. When a database update starts, a delayed busy flag is
 * armed. When the update ends, quick filters are cleared, a module is loaded if the page has none,
 * and the current module is refreshed. The filter and calendar controls either apply a new period
 * to this database or build a new PaginaView that carries the current filters, and
 * NovaAbaAdicionada passes it on. Menu pinning is shared with App and saved in the preferences,
 * and _carregando keeps the loading sequence from writing it back.
 */
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.Views.Configuracoes;
using ValraRen.Views.Controls;
using ValraRen.Views.Controls.Abas;
using ValraRen.Views.Controls.CalendarMenu3;
using ValraRen.Views.Controls.Filtros;
using ValraRen.Views.Controls.MenuModulos;
using ValraRen.Views.Filtros;
using ValraRen.Views.Modulos;
using ValraRen.VirtualDatabase.Model;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Animation;
using System.Windows.Threading;

namespace ValraRen.Views.Pagina
{
    public partial class PaginaView : UserControl, IConteudoAba, IDisposable, INotifyPropertyChanged
    {
        #region Propriedades

        /// <summary>
        /// TituloAlterado and IconeAlterado are raised after each module switch with the new
        /// module's name and icon. NovaAbaAdicionada carries content for a new tab that was
        /// requested by a module or by the filter and calendar controls.
        /// </summary>
        public event EventHandler<TituloAlteradoEventArgs>? TituloAlterado;
        public event EventHandler<IconeAlteradoEventArgs>? IconeAlterado;
        public event EventHandler<NovaAbaAdicionadaEventArgs>? NovaAbaAdicionada;
        public event EventHandler<TooltipAlteradoEventArgs>? TooltipAlterado;
        /// <summary>
        /// No code in this class calls the On...Changed methods below directly. Each one is named
        /// after the property whose change it reacts to.
        /// </summary>
        public event PropertyChangedEventHandler? PropertyChanged;

        public bool FiltrosVisiveis { get; private set; }
        public bool CalendarioVisivel { get; private set; }
        /// <summary>
        /// The header shows when either part is visible. For example, a module that allows dates
        /// but not filters still shows it.
        /// </summary>
        public bool CabecalhoVisivel => FiltrosVisiveis || CalendarioVisivel;
        /// <summary>
        /// Set to true only by the delayed timer tick in ExibirAguardeComAtraso, and back to false
        /// in ProcessamentoFinalizado. OnAplicandoFiltrosChanged copies the value to the current
        /// module.
        /// </summary>
        public bool AplicandoFiltros { get; private set; }
        /// <summary>
        /// TelaGrande and MenuLateralGrande are both recomputed from the page's width in
        /// ControlePagina_SizeChanged.
        /// </summary>
        public bool TelaGrande { get; private set; }
        public bool LabelInicioVisivel { get; private set; }
        /// <summary>
        /// Recomputed after every database update by AvisoSemResultadosSeNecessario.
        /// </summary>
        public bool SemResultados { get; private set; }
        public IModulo? ModuloAtual { get; private set; }
        /// <summary>
        /// Copied from the database once it has been created. It is not changed when the user picks
        /// a different period.
        /// </summary>
        public Periodo? PeriodoPermitido { get; private set; }
        /// <summary>
        /// MenuVisivel only drives the slide animation while the menu is not pinned (MenuFixado
        /// false).
        /// </summary>
        public bool MenuVisivel { get; set; } = true;
        public bool MenuLateralGrande { get; private set; } = false;
        public bool MenuFixado { get; set; } = true;

        /// <summary>
        /// Copies the busy flag to the current module, if there is one. Errors are logged and not
        /// rethrown, so a failing module does not break the update flow.
        /// </summary>
        public void OnAplicandoFiltrosChanged()
        {
            try
            {
                if (ModuloAtual is null)
                    return;

                ModuloAtual.EstaProcessando = AplicandoFiltros;
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "Erro ao aplicar filtros");
            }
        }

        public void OnMenuFixadoChanged()
        {
            // While Loaded is still running, ConfiguraMenuFixado sets this property from the
            // preferences. Returning here keeps that value from being animated, sent to App and
            // saved again.
            if (_carregando)
                return;

            // A page without a module keeps its menu where it is. Only the App state and the
            // preferences are updated in that case.
            if (ModuloAtual != null)
                AnimaMenu(MenuFixado);

            (System.Windows.Application.Current as App).SetMenuFixado(MenuFixado);

            var preferencias = Preferencias.GetPreferencias();
            preferencias.MenuFixado = MenuFixado;
            preferencias.Salvar();
        }

        public void OnMenuVisivelChanged()
        {
            // A pinned menu ignores visibility changes. The hover handlers also check MenuFixado
            // before changing MenuVisivel.
            if (MenuFixado)
                return;

            if (ModuloAtual is null)
                return;

            AnimaMenu(MenuVisivel);
            (System.Windows.Application.Current as App).SetMenuVisivel(MenuVisivel);
        }

        /// <summary>
        /// Looks up the show or hide DoubleAnimation by resource key and runs it on the X offset of
        /// the "SlideToLeft" TranslateTransform. Nothing moves unless the resource found is a
        /// DoubleAnimation.
        /// </summary>
        private void AnimaMenu(bool mostrar)
        {
            string storyboardName = mostrar
                ? "ShowMenuAnimation"
                : "HideMenuAnimation";

            var animation = FindResource(storyboardName) as DoubleAnimation;

            if (animation is not null)
            {
                var translateTransform = FindResource("SlideToLeft") as TranslateTransform;
                translateTransform.BeginAnimation(TranslateTransform.XProperty, animation);
            }
        }

        #endregion

        #region Campos

        //Campos privados
        private readonly IList<Filtro> _filtrosIniciais = new List<Filtro>();
        /// <summary>
        /// Set only by the bool constructor. On load it decides whether ResumoVendasDia is
        /// preselected and whether the header starts hidden.
        /// </summary>
        private bool _ehPrimeiraAbaAberta;
        /// <summary>
        /// _periodoInicial, _moduloInicial and _configuracoesModuloInicial are set only by the
        /// constructor that receives a starting module. They stay null for the other two
        /// constructors.
        /// </summary>
        private readonly Periodo? _periodoInicial;
        /// <summary>
        /// Created anew on each Loaded by VirtualDatabaseStorage and handed back to it in
        /// DesatachaEventosDoBanco when the page unloads.
        /// </summary>
        private VirtualDatabase.DataModel.Database? _virtualDatabase;
        private readonly eModulo? _moduloInicial;
        private readonly IConfiguracoesModulo? _configuracoesModuloInicial;
        /// <summary>
        /// Replaced each time an update starts. ProcessamentoFinalizado stops it, so a fast update
        /// never shows the busy state.
        /// </summary>
        private DispatcherTimer? _timerPesquisa;
        private Usuario? _usuario;
        private IPreferencias? _preferencias;
        /// <summary>
        /// Starts true and is set to false as the last step of UserControl_Loaded.
        /// </summary>
        private bool _carregando = true;
        #endregion

        #region Construtores
        /// <summary>
        /// Construtor para primeira tela
        /// </summary>
        public PaginaView()
        {
            // Errors in InitializeComponent are only logged, so the page object is still created
            // and returned to the caller.
            try
            {
                //Pega usuário atual
                _usuario = SessionSettings.Usuario;

                //Inicializa componentes de tela
                this.InitializeComponent();
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Página] Erro iniciando tela");
            }
        }

        /// <summary>
        /// Construtor para segunda e subsequentes telas
        /// </summary>
        public PaginaView(bool ehPrimeiraAbaAberta)
        {
            try
            {
                //Pega usuário atual
                _usuario = SessionSettings.Usuario;
                // The first-tab flag is stored before InitializeComponent. UserControl_Loaded,
                // which reads it, runs later.
                _ehPrimeiraAbaAberta = ehPrimeiraAbaAberta;
                //Inicializa componentes de tela
                InitializeComponent();
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Página] Erro iniciando tela");
            }
        }

        /// <summary>
        /// Construtor para TelaEscolha
        /// </summary>
        public PaginaView(eModulo moduloInicial, IConfiguracoesModulo? configuracoesModuloInicial, IList<Filtro> filtros, Periodo? periodo = null)
        {
            try
            {
                _moduloInicial = moduloInicial;
                _configuracoesModuloInicial = configuracoesModuloInicial;
                // The caller's list is kept as the same reference. On load,
                // CarregarVirtualDatabase adds it to the new database only when it is non-null and
                // has at least one filter.
                _filtrosIniciais = filtros;
                _usuario = SessionSettings.Usuario;
                // Without a period, _periodoInicial stays null, and on load the calendar selects
                // the whole permitted period.
                if (periodo is not null)
                    _periodoInicial = periodo;
                InitializeComponent();
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Página] Erro iniciando tela");
            }
        }
        #endregion

        #region Métodos privados
        /// <summary>
        /// Handler de Loaded do Control
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                // Order matters here. The database must exist before the filter control receives
                // it and before any module is built from it. _carregando is cleared last, once the
                // menu pin has been read. CarregarVirtualDatabase handles its own errors by
                // shutting the application down. Errors from the later steps are sent to telemetry
                // and logged.
                _preferencias = Preferencias.GetPreferencias();

                await CarregarVirtualDatabase();
                CarregarFiltros();
                ConfiguraAberturaInicial(_ehPrimeiraAbaAberta);
                ExibeOuEscondeFiltros(_ehPrimeiraAbaAberta);
                ConfiguraMenuFixado();
                _carregando = false;
            }
            catch (Exception ex)
            {
                TelemetriaStorage.RegistrarErro($"Erro ao carregar página: {ex.Message}");
                Serilog.Log.Error(ex, "[Pagina] Erro");
            }
        }

        private void ConfiguraMenuFixado()
        {
            // This sets MenuFixado while _carregando is true, so OnMenuFixadoChanged returns
            // early. Later changes raised by App update this page through the handler below,
            // until the page unloads (UserControl_Unloaded); each load joins it again.
            MenuFixado = Preferencias.GetPreferencias().MenuFixado;
            (System.Windows.Application.Current as App).MenuFixadoChanged += App_MenuFixadoChanged;

        }

        private void App_MenuFixadoChanged(object? s, MenuFixadoAlteradoEventArgs e)
        {
            MenuFixado = e.MenuFixado;
        }

        private void UserControl_Unloaded(object sender, RoutedEventArgs e)
        {
            (System.Windows.Application.Current as App).MenuFixadoChanged -= App_MenuFixadoChanged;
        }

        /// <summary>
        /// Importante: Função Async
        /// </summary>
        private async void AtualizacaoBancoFinalizada(object sender, EventArgs e)
        {
            // Runs when an update ends. It first sets the no-results flag, then stops the busy
            // timer, clears the quick filters and may load the preferred module. Only after that
            // is the current module refreshed.
            AvisoSemResultadosSeNecessario();
            ProcessamentoFinalizado(sender, e);

            try
            {
                // If ProcessamentoFinalizado has just loaded the preferred module, it is this new
                // module that gets refreshed. A failed refresh shows a message, and the page stays
                // open so the user can change filters or period.
                if (ModuloAtual is not null)
                    await ModuloAtual.Atualiza();
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "Erro na atualização de banco");
                _ = System.Windows.MessageBox.Show("Não foi possível carregar o módulo. Tente novamente com outros filtros ou outro período.", "Erro ao carregar módulo", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private async Task CarregarVirtualDatabase()
        {
            // Uses the values captured by the constructor. Both are null or empty for the first
            // two constructors.
            await CarregarVirtualDatabase(_filtrosIniciais, _periodoInicial);
        }

        private async Task CarregarVirtualDatabase(IList<Filtro> filtros, Periodo? periodo)
        {
            try
            {
                _virtualDatabase = await VirtualDatabaseStorage.CreateNewDatabase();

                bool possuiFiltros = filtros is not null && filtros!.Count > 0;
                // A period that equals the database's permitted range on both ends counts as no
                // period. For example, passing exactly the permitted start and end skips
                // AplicaPeriodoAsync, while moving only the end date by one day applies it.
                bool possuiPeriodo = periodo is not null && (periodo.Inicial != _virtualDatabase.PeriodoPermitido.Inicial || periodo.Final != _virtualDatabase.PeriodoPermitido.Final);

                if (possuiFiltros || possuiPeriodo)
                {
                    //Ao passar pelo segundo parametro como true, executa a atualização no banco
                    if (possuiFiltros)
                        await _virtualDatabase.AdicionaFiltrosAsync(filtros!, !possuiPeriodo);

                    //Se tem período personalizado, aplica período
                    if (possuiPeriodo)
                        await _virtualDatabase.AplicaPeriodoAsync(periodo!);
                }

                // The update events are attached only after the initial filters and period have
                // been applied.
                AtachaEventosAoBanco();

                PeriodoPermitido = _virtualDatabase.PeriodoPermitido;

                // The only caller passes _periodoInicial as periodo, so this null check also
                // covers the periodo! dereference below.
                if (_periodoInicial is not null)
                {
                    MenuCalendario.SelecionaData(periodo!.Inicial, periodo.Final);
                }
                else
                {
                    //Seleciona todo período como padrão
                    MenuCalendario.SelecionaTodoOPeriodo();
                }
            }
            catch (Exception ex)
            {
                // Any failure while creating or filtering the database shows a message and then
                // ends the whole application.
                Serilog.Log.Error(ex, "Erro ao carregar nova aba");
                _ = System.Windows.MessageBox.Show("Desculpe, não foi possível carregar este módulo. O Cyreren será encerrado", "Erro ao carregar módulo.", MessageBoxButton.OK, MessageBoxImage.Error);
                Application.Current.Shutdown(0);
            }
        }

        /// <summary>
        /// Forwards the database's ComecouAtualizacaoBanco event to AtualizacaoBancoIniciada.
        /// </summary>
        private void BancoComecouAtualizacao(object se, EventArgs ev)
        {
            AtualizacaoBancoIniciada(se, ev);
        }

        /// <summary>
        /// The handlers are detached before the database is removed from storage, so a late update
        /// cannot reach this page.
        /// </summary>
        /// <summary>
        /// The page follows its database's updates (busy state, then the module's refresh) until
        /// it is unloaded, when it hands the database back.
        /// </summary>
        private void AtachaEventosAoBanco()
        {
            _virtualDatabase!.ComecouAtualizacaoBanco += BancoComecouAtualizacao;
            _virtualDatabase.BancoAtualizado += AtualizacaoBancoFinalizada;
            Unloaded += DesatachaEventosDoBanco;
        }

        private void DesatachaEventosDoBanco(object s, RoutedEventArgs e)
        {
            // Uses whatever database _virtualDatabase holds at the moment the page unloads.
            _virtualDatabase!.ComecouAtualizacaoBanco -= BancoComecouAtualizacao;
            _virtualDatabase.BancoAtualizado -= AtualizacaoBancoFinalizada;
            VirtualDatabaseStorage.RemoverDatabase(_virtualDatabase);
        }

        private void NovaAba(IConteudoAba conteudoAba)
        {
            // The host receives the content through the event. If nothing is subscribed, the
            // request is silently dropped.
            NovaAbaAdicionada?.Invoke(this, new NovaAbaAdicionadaEventArgs(conteudoAba));
        }

        private void CarregarModulo(eModulo tipoModulo)
        {
            CarregarModulo(tipoModulo, null);
        }

        private void CarregarModulo(eModulo tipoModulo, IConfiguracoesModulo? configuracoes)
        {
            CarregarModulo(tipoModulo, configuracoes, true);
        }

        private void CarregarModulo(eModulo tipoModulo, IConfiguracoesModulo? configuracoes, bool incluiNoHistorico)
        {
            // Asking for the type that is already shown does nothing, so the current module is not
            // disposed and rebuilt.
            if (ModuloAtual?.TipoModulo == tipoModulo)
                return;

            // Order of the switch: hide the start label, dispose the old module, build the new
            // one, clear the quick filters, report the new title and icon, mark the menu entry,
            // then set header visibility from the new module's PermiteFiltros and PermiteData.
            OcultarInstrucoesInicioAba();
            LimpaModuloAnterior();
            AdicionaControleModulo(tipoModulo, configuracoes);
            LimparFiltrosRapidos();
            DisparaEventoDeTrocaDeModulo();
            // If marking the menu entry raises ModuloSelecionado again, the same-type check above
            // stops a second load.
            SelecionaMenuSeNecessario(tipoModulo);
            ExibeOuEscondeFiltros(false);
        }

        private void LimpaModuloAnterior()
        {
            if (ModuloAtual is null)
                return;

            // The reference is cleared after disposal so later checks see that there is no module
            // during the switch.
            ModuloAtual?.Dispose();
            ModuloAtual = null;
        }

        private void OcultarInstrucoesInicioAba()
        {
            LabelInicioVisivel = false;
        }

        private void DisparaEventoDeTrocaDeModulo()
        {
            if (ModuloAtual is null)
                return;

            // Both events are invoked without a null check, so the host subscribes to them before
            // any module loads.
            TituloAlterado!.Invoke(this, new TituloAlteradoEventArgs(ModuloAtual.Nome));
            IconeAlterado!.Invoke(this, new IconeAlteradoEventArgs(ModuloAtual.Icone));
        }

        private void SelecionaMenuSeNecessario(eModulo tipoModulo)
        {
            MenuModulosControle.SetModuloSelecionado(tipoModulo, true);
        }

        private void AdicionaControleModulo(eModulo tipoModulo, IConfiguracoesModulo? configuracoes)
        {
            // The factory builds the view on this page's database. TelaGrande compares the width
            // of Controle with the module's own minimum, as Controle_SizeChanged does later.
            ModuloAtual = ModuloFactory.GetView(tipoModulo, _virtualDatabase, configuracoes);
            ModuloAtual.TelaGrande = Controle.ActualWidth >= ModuloAtual.LarguraMinimaTelaGrande;
            AtachaEventosAoModulo(ModuloAtual);
            // The preferred module is set on the preferences object but not saved here.
            // ProcessamentoFinalizado later reads ModuloPrincipal from _preferencias.
            DefineModuloPrincipalNasPreferencias(tipoModulo);
        }

        private void AvisoSemResultadosSeNecessario()
        {
            // The ! operator applied to the nullable bool gives null when there is no database,
            // and ?? turns that into false. When PossuiResultadosFiltrados is false, SemResultados
            // becomes true.
            SemResultados = !_virtualDatabase?.PossuiResultadosFiltrados ?? false;
        }

        /// <summary>
        /// There are three cases. The first opening hides both parts. With no module both parts are
        /// shown. Otherwise the module's PermiteFiltros and PermiteData decide each part.
        /// </summary>
        private void ExibeOuEscondeFiltros(bool ehPrimeiraAbertura)
        {
            if (ehPrimeiraAbertura)
            {
                FiltrosVisiveis = false;
                CalendarioVisivel = false;
                return;
            }

            if (ModuloAtual is null)
            {
                FiltrosVisiveis = true;
                CalendarioVisivel = true;
                return;
            }

            FiltrosVisiveis = ModuloAtual.PermiteFiltros;
            CalendarioVisivel = ModuloAtual.PermiteData;
        }

        private void CarregarFiltros()
        {
            // The filter control gets the database before it refreshes its controls, so this call
            // must follow CarregarVirtualDatabase.
            ControleFiltros.VirtualDatabase = _virtualDatabase;
            ControleFiltros.AtualizaControles();
        }

        private void AtachaEventosAoModulo(IModulo modulo)
        {
            // These lambdas are never detached. The module is disposed when the page switches away
            // from it.
            modulo.AdicionarAba += (se, ev) => NovaAba(ev.ConteudoAba);
            // A module can ask to navigate to another module, which runs the full switch in
            // CarregarModulo.
            modulo.NavegarParaModulo += (se, ev) => CarregarModulo(ev.Modulo);
            modulo.FiltrosRapidosAlterados += (se, ev) => ControleFiltros.FiltrosRapidos = ev.Filtros;
            modulo.DataSelecionada += (se, ev) =>
            {
                //Se é null, sinaliza esconder tag
                if (ev == null)
                {
                    MenuCalendario.EsconderFiltroRapido();
                    return;
                }

                MenuCalendario.ExibirFiltroRapido(ev.Texto, ev.Periodo);
            };
        }

        private void DefineModuloPrincipalNasPreferencias(eModulo tipoModulo)
        {
            Preferencias.GetPreferencias().ModuloPrincipal = tipoModulo;
        }

        private void LimparFiltrosRapidos()
        {
            // A new empty list replaces the quick filters. This runs on every module switch and
            // after every finished update.
            ControleFiltros.FiltrosRapidos = new List<Filtro>();
            MenuCalendario.EsconderFiltroRapido();
        }

        private void ConfiguraAberturaInicial(bool ehPrimeiraAbaAberta)
        {
            //Se é a primeira aba aberta, seleciona o módulo de resumo de vendas do dia
            if (ehPrimeiraAbaAberta)
            {
                // The first tab only marks ResumoVendasDia in the menu and returns. The module is
                // not loaded here through CarregarModulo.
                MenuModulosControle.SetModuloSelecionado(eModulo.ResumoVendasDia, true);
                return;
            }

            //Se tem um módulo inicial passado por parametro, carrega de imediato
            if (_moduloInicial is not null)
            {
                // The initial module is loaded at once with the configuration passed to the
                // constructor.
                CarregarModulo(_moduloInicial.Value, _configuracoesModuloInicial);
                return;
            }
            // With neither a first-tab flag nor an initial module, the page shows its start
            // instructions and waits for a menu choice.
            ExibirInstrucoesNovaAba();
        }

        private void ExibirInstrucoesNovaAba()
        {
            LabelInicioVisivel = true;
        }

        private void ProcessamentoFinalizado(object sender, EventArgs e)
        {
            // Stopping the timer before its 1500 ms tick means a short update never sets
            // AplicandoFiltros to true.
            _timerPesquisa?.Stop();
            AplicandoFiltros = false;
            LimparFiltrosRapidos();
            ExibeModuloPrincipalSeNecessario();

            void ExibeModuloPrincipalSeNecessario()
            {
                //Se já tem módulo ou tem um módulo inicial informado, não faz nada aqui
                if (ModuloAtual != null || _moduloInicial is not null)
                    return;

                var moduloPrincipal = _preferencias!.ModuloPrincipal;
                MenuModulosControle.SetModuloSelecionado(moduloPrincipal, true);
                CarregarModulo(moduloPrincipal);
            }
        }

        private void AtualizacaoBancoIniciada(object sender, EventArgs e)
        {
            ExibirAguardeComAtraso();
        }

        private void ExibirAguardeComAtraso()
        {
            //Configura atraso para exibir o aguarde
            _timerPesquisa?.Stop();
            // The busy state appears only after a 1500 ms delay. An 800 ms update never shows it,
            // while a 2 s update shows it after 1.5 s until ProcessamentoFinalizado clears it.
            // Stopping any earlier timer first means only the latest update arms the flag.
            _timerPesquisa = new DispatcherTimer() { Interval = new TimeSpan(0, 0, 0, 0, 1500) };
            _timerPesquisa.Tick += (eSender, eArgs) =>
            {
                AplicandoFiltros = true;
                _timerPesquisa.Stop();
            };
            _timerPesquisa.Start();
        }
        #endregion

        #region Eventos
        private void ControleFiltros_FiltroClicado(object sender, FiltroClicadoEventArgs e)
        {
            if (sender is not TagFiltro filtroClicado)
                return;

            if (_virtualDatabase is null)
                return;

            // The tag's title is matched to a column type by its plural description. When no type
            // matches, no dialog opens.
            string tituloClicado = filtroClicado.Options?.Titulo ?? "";
            var eTipoClicado = _virtualDatabase.Tipos.FirstOrDefault(t => t.DescricaoPlural == tituloClicado)?.TipoColuna;

            if (eTipoClicado is null)
                return;

            // Opens a modal filter dialog for that column type on this page's database, owned by
            // the main window.
            new FiltrosView(_virtualDatabase, eTipoClicado!.Value).ShowDialog(System.Windows.Application.Current.MainWindow);
        }

        private async void MenuModulosControle_ModuloSelecionado(object sender, ModuloSelecionadoEventArgs e)
        {
            // Menu selections are ignored until the database exists, for example while Loaded is
            // still running.
            if (_virtualDatabase is null)
                return;

            await Task.Delay(10);
            CarregarModulo(e.ModuloSelecionado);
        }

        private void ControlePagina_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Page width of 800 or more sets TelaGrande, and 1400 or more sets MenuLateralGrande.
            // A width of 1000 sets only the first.
            TelaGrande = ActualWidth >= 800;
            MenuLateralGrande = ActualWidth >= 1400;
        }

        private void BotaoConfiguracoes_Click(object sender, RoutedEventArgs e)
        {
            new ConfiguracoesView(_usuario?.Email).ShowDialog(System.Windows.Application.Current.MainWindow);
        }

        public void Dispose()
        {
            // Disposes only the current module. The database is handed back in the Unloaded
            // handler instead.
            ModuloAtual?.Dispose();
        }

        private void ControleFiltros_FiltroAdicionadoNovaAba(object sender, FiltroAdicionadoNovaAbaEventArgs e)
        {
            if (ModuloAtual is null)
                return;

            var filtrosParaNovaAba = e.Filtros;

            //Garante como filtros para eTipos que não estão aplicados
            var tiposAdicionados = filtrosParaNovaAba.Select(filtro => filtro.Tipo).Distinct().ToArray();
            // The filters for the new tab replace any current filters of the same Tipo, and the
            // other current filters are carried over. For example, with current filters on types A
            // and B and a new filter on A, the new tab gets the new A filter plus the existing B
            // filters.
            var outrosFiltrosParaAplicar = _virtualDatabase!.Filtros.Where(filtro => !tiposAdicionados.Contains(filtro.Tipo));

            var todosFiltrosParaAplicar = filtrosParaNovaAba.Union(outrosFiltrosParaAplicar).ToList();

            // The new page gets the same module type with no configuration, the merged filters and
            // this database's selected dates. It is a separate PaginaView that builds its own
            // database on load.
            var pagina = new PaginaView(ModuloAtual!.TipoModulo, null, todosFiltrosParaAplicar!, new Periodo(_virtualDatabase.DataInicialSelecionada, _virtualDatabase.DataFinalSelecionada));
            NovaAba(pagina);
        }

        private void MenuCalendario_DataAlteradaNovaAba(object sender, DataAlteradaEventArgs e)
        {
            if (ModuloAtual is null)
                return;

            // ToList gives the new page its own list, containing the same filter objects, together
            // with the period chosen in the calendar.
            var filtrosClonados = _virtualDatabase!.Filtros.ToList();
            var pagina = new PaginaView(ModuloAtual!.TipoModulo, null, filtrosClonados, new Periodo(e.DataInicial, e.DataFinal));
            NovaAba(pagina);
        }

        /// <summary>
        /// O menu de calendario personalizado foi de alterado. Aplica o filtro para esse calendario.
        /// </summary>
        private async void MenuCalendario_DataSelecionadaAlterada(object sender, DataAlteradaEventArgs e)
        {
            // DateOnly.MinValue on either end means no date has been chosen yet, so no period is
            // applied.
            if (e.DataInicial == DateOnly.MinValue)
                return;

            if (e.DataFinal == DateOnly.MinValue)
                return;

            if (_virtualDatabase is null)
                return;

            // Applying the period starts a database update through the attached events, which
            // leads to the delayed busy flag and the module refresh.
            await _virtualDatabase.AplicaPeriodoAsync(new Periodo(e.DataInicial, e.DataFinal));
        }

        private void MenuCalendario_NovaAbaRequisitada(object sender, FiltrosNovaAbaEventArgs e)
        {
            if (ModuloAtual is null)
                return;

            // Same as MenuCalendario_DataAlteradaNovaAba: same module type, copied filter list and
            // the requested period in a new page.
            var filtrosClonados = _virtualDatabase!.Filtros.ToList();
            var pagina = new PaginaView(ModuloAtual!.TipoModulo, null, filtrosClonados, new Periodo(e.DataInicial, e.DataFinal));
            NovaAba(pagina);
        }

        private void Controle_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            if (ModuloAtual is null)
                return;

            // Only width changes matter, because the module's large-screen flag depends on the
            // width of Controle alone.
            if (!e.WidthChanged)
                return;

            ModuloAtual.TelaGrande = Controle.ActualWidth >= ModuloAtual.LarguraMinimaTelaGrande;
        }

        private void GridMenu_MouseEnter(object sender, System.Windows.Input.MouseEventArgs e)
        {
            if (MenuFixado)
                return;

            // While unpinned, the menu slides in when the mouse enters its grid.
            MenuVisivel = true;
        }

        private void PainelPrincipal_MouseEnter(object sender, System.Windows.Input.MouseEventArgs e)
        {
            if (MenuFixado)
                return;

            // Without a module, entering the main panel does not hide the menu, which keeps module
            // selection reachable.
            if (ModuloAtual is null)
                return;

            MenuVisivel = false;
        }

        private void ControlePagina_MouseLeave(object sender, System.Windows.Input.MouseEventArgs e)
        {
            if (MenuFixado)
                return;

            var mouseX = e.GetPosition(System.Windows.Application.Current.MainWindow).X;
            // The menu reopens only when the mouse leaves the page at 50 pixels or less from the
            // main window's left edge. Leaving at an X of 300 has no effect.
            if (mouseX > 50)
                return;

            MenuVisivel = true;
           
        }

        private void Popup_Opened(object sender, EventArgs e)
        {

        }
        #endregion
    }
}
