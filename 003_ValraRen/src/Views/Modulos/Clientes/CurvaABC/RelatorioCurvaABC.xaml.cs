using System;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using PropertyChanged;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Serilog;

namespace ValraRen.Views.Modulos.Clientes.CurvaABC
{
    public partial class RelatorioCurvaABC : UserControl, IModulo, IDisposable, INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
            => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));

        /// <summary>
        /// [DoNotNotify] stops the PropertyChanged weaver from injecting its own notification,
        /// because the setter already raises it by hand; the same pattern repeats on the properties
        /// below.
        /// </summary>
        [DoNotNotify]
        public bool PermiteCompartilhar
        {
            get => permiteCompartilhar;
            private set
            {
                if (permiteCompartilhar == value) return;
                permiteCompartilhar = value;
                OnPropertyChanged();
            }
        }
        private bool permiteCompartilhar;

        /// <summary>Delegate para criar o arquivo excel</summary>
        public Func<string, Task> CreateExcelFile => SaveExcel;

        /// <summary>Ação para copiar o conteúdo atual para a área de transferência</summary>
        public Action CopiarConteudo => _relatorio.CopiarConteudoParaAreaDeTransferencia;

        /// <summary>
        /// Depends on ClassificarPor and VirtualDatabase, so both of their setters raise a change
        /// for this name as well.
        /// </summary>
        public string NomeModuloCompartilhamento =>
            $"Relatório de curva ABC de clientes por {ElementoFactory.GetElemento(ClassificarPor, VirtualDatabase).NomeSingular.ToLower()}";

        /// <summary>
        /// Each instance gets a new GUID string, so the group name differs between instances.
        /// </summary>
        private string nomeGrupoRadios = Guid.NewGuid().ToString();

        [DoNotNotify]
        public bool BuscaVisivel
        {
            get => buscaVisivel;
            set
            {
                if (buscaVisivel == value) return;
                buscaVisivel = value;
                OnPropertyChanged();
            }
        }

        private bool buscaVisivel;

        [DoNotNotify]
        public string NomeGrupoRadios
        {
            get => nomeGrupoRadios;
            set
            {
                if (string.Equals(nomeGrupoRadios, value, StringComparison.Ordinal)) return;
                nomeGrupoRadios = value;
                OnPropertyChanged();
            }
        }

        [DoNotNotify]
        public UserControl RelatorioControl
        {
            get => relatorioControl;
            set
            {
                if (Equals(relatorioControl, value)) return;
                relatorioControl = value;
                OnPropertyChanged();
            }
        }
        private UserControl relatorioControl;
        [DoNotNotify]
        public bool PainelClienteVisivel => BotaoClienteVisivel && BotaoClienteClicado;
        [DoNotNotify]
        public bool BotaoClienteVisivel
        {
            get => botaoClienteVisivel;
            set
            {
                if (botaoClienteVisivel == value) return;
                botaoClienteVisivel = value;
                OnPropertyChanged(nameof(PainelClienteVisivel));
                OnPropertyChanged();
            }
        }
        private bool botaoClienteVisivel;
        [DoNotNotify]
        public bool BotaoClienteClicado
        {
            get => botaoClienteClicado;
            set
            {
                if (botaoClienteClicado == value) return;
                botaoClienteClicado = value;
                OnPropertyChanged(nameof(PainelClienteVisivel));
                OnPropertyChanged();
            }
        }
        private bool botaoClienteClicado;
        [DoNotNotify]
        public Database VirtualDatabase
        {
            get => virtualDatabase;
            private set
            {
                // Dependent properties are notified before this one because both are derived from
                // the database.
                if (Equals(virtualDatabase, value)) return;
                virtualDatabase = value;
                OnPropertyChanged(nameof(NomeModuloCompartilhamento));
                OnPropertyChanged(nameof(PossuiResultado));
                OnPropertyChanged();
            }
        }
        private Database virtualDatabase;
        [DoNotNotify]
        public eTipoSelecao ClassificarPor
        {
            get => classificarPor;
            set
            {
                // The report is updated through OnClassificarPorChanged before this property's own
                // notification. That call is async void, so the refresh it starts is not awaited
                // here.
                if (classificarPor == value) return;
                classificarPor = value;
                OnPropertyChanged(nameof(NomeModuloCompartilhamento));
                OnClassificarPorChanged();
                OnPropertyChanged();
            }
        }
        private eTipoSelecao classificarPor;
        [DoNotNotify]
        public bool ExibirPercentuais
        {
            get => exibirPercentuais;
            set
            {
                if (exibirPercentuais == value) return;
                exibirPercentuais = value;
                OnExibirPercentuaisChanged();
                OnPropertyChanged();
            }
        }
        private bool exibirPercentuais;
        [DoNotNotify]
        public int[] ClientesSelecionados
        {
            get => clientesSelecionados;
            set
            {
                // Equals on arrays compares references, so assigning a new array with the same ids
                // still notifies.
                if (Equals(clientesSelecionados, value)) return;
                clientesSelecionados = value;
                OnPropertyChanged();
            }
        }
        private int[] clientesSelecionados;

        // Guarda os percentuais das classes ABC
        private int _classeA;
        private int _classeB;
        private int _classeC;

        /// <summary>
        /// Stays false until UserControl_Loaded finishes. Handlers that fire while preferences are
        /// being applied check it and skip reloading.
        /// </summary>
        private bool _iniciado = false;

        private IRelatorioCurvaABC _relatorio;

        /// <summary>
        /// Does nothing while no view exists, as during the first CarregaPreferencias. Before
        /// initialization it only copies the value into the view. Because this is async void,
        /// errors from Atualiza are caught and shown here; the caller cannot observe them.
        /// </summary>
        public async void OnClassificarPorChanged()
        {
            if (_relatorio == null) return;
            _relatorio.ClassificarPor = ClassificarPor;
            if (_iniciado)
            {
                try
                {
                    await Atualiza();
                }
                catch (Exception ex)
                {
                    Log.Error(ex, "[Curva ABC]: Erro ao selecionar opção de valor");
                    MessageBox.Show("Desculpe, houve um erro ao atualizar esse relatório.\n\nCaso o problema persiste, tente reinstalar o Cyreren BI.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }
        }

        /// <summary>
        /// Only hands the flag to the view; no refresh is requested from here.
        /// </summary>
        public void OnExibirPercentuaisChanged()
        {
            if (_relatorio == null) return;
            _relatorio.ExibirPercentuais = ExibirPercentuais;
        }

        /// <summary>
        /// DataContext points at the control itself, so the XAML bindings created by
        /// InitializeComponent resolve against these properties.
        /// </summary>
        public RelatorioCurvaABC(Database virtualDatabase, bool permiteExportar)
        {
            DataContext = this;
            VirtualDatabase = virtualDatabase;
            PermiteCompartilhar = permiteExportar;
            InitializeComponent();
        }
        /// <summary>
        /// Preferences must be applied before CarregaRelatorioAsync, because GetRelatorio reads the
        /// radio state, ClassificarPor, ExibirPercentuais and the thresholds. The finally block
        /// marks the control as started even if loading fails, so later user actions still trigger
        /// reloads.
        /// </summary>
        private async void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                CarregaPreferencias();
                await CarregaRelatorioAsync();
            }
            catch (Exception ex)
            {
                Log.Error(ex, "Erro ao carregar módulo {Titulo}", Nome);
                TelemetriaStorage.RegistrarErro($"Erro ao carregar módulo {Nome}");
            }
            finally
            {
                _iniciado = true;
            }
        }

        public event EventHandler<NavegarModuloEventArgs> NavegarParaModulo;
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosRapidosAlterados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;

        private void CarregaPreferencias()
        {
            var preferencias = Preferencias.GetPreferencias();

            _classeA = preferencias.CurvaABC_Relatorio_ClasseA;
            _classeB = preferencias.CurvaABC_Relatorio_ClasseB;
            _classeC = preferencias.CurvaABC_Relatorio_ClasseC;

            FaixaABC.ClasseA = preferencias.CurvaABC_Relatorio_ClasseA;
            FaixaABC.ClasseB = preferencias.CurvaABC_Relatorio_ClasseB;
            FaixaABC.ClasseC = preferencias.CurvaABC_Relatorio_ClasseC;

            BotaoClienteClicado = preferencias.CurvaABC_Relatorio_PainelClienteVisivel;

            ClassificarPor = preferencias.CurvaABC_Relatorio_ClassificarPor;

            if (preferencias.CurvaABC_Relatorio_Agrupamento == eAgrupamentoRelatorioCurvaABC.Todos)
                Todos.IsChecked = true;
            else
                Agrupar.IsChecked = true;

            ExibirPercentuais = preferencias.CurvaABC_Relatorio_ExibirPercentual;
        }

        public Model.eModulo TipoModulo => eModulo.RelatorioCurvaABC;

        public string Nome => "Curva ABC";

        public ImageSource Icone => (ImageSource)FindResource("IconeComposicaoCurvaABC");


        public bool PermiteFiltros => true;

        private bool telaCheia;

        public bool TelaCheia
        {
            get => telaCheia;
            set
            {
                if (telaCheia == value) return;
                telaCheia = value;
                OnPropertyChanged();
            }
        }

        private bool estaProcessando;

        public bool EstaProcessando
        {
            get => estaProcessando;
            set
            {
                if (estaProcessando == value) return;
                estaProcessando = value;
                OnPropertyChanged();
            }
        }

        public bool PermiteData
        {
            get => true;
        }

        private bool telaGrande;

        [DoNotNotify]
        public bool TelaGrande
        {
            get => telaGrande;
            set
            {
                if (telaGrande == value) return;
                telaGrande = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Counts as having results when no database is set; otherwise it is true only when at
        /// least one sale exists.
        /// </summary>
        [DoNotNotify]
        public bool PossuiResultado => VirtualDatabase == null || VirtualDatabase.Vendas.Any();

        /// <summary>
        /// Default width threshold of 1200.
        /// </summary>
        private double larguraMinimaTelaGrande = 1200d;

        [DoNotNotify]
        public double LarguraMinimaTelaGrande
        {
            get => larguraMinimaTelaGrande;
            set
            {
                if (larguraMinimaTelaGrande == value) return;
                larguraMinimaTelaGrande = value;
                OnPropertyChanged();
            }
        }

        private void Busca_BuscaAtualizada(object sender, EventArgs e)
        {
            // The search is skipped while no view has been created.
            _relatorio?.Busca(Busca.Valor);
        }

        private void Visualizacao_FiltrosSelecionadosAlterados(object sender, FiltrosSelecionadosRelatorioEventArgs e)
        {
            // The host is told first, then the ids are collected; each filter is expected to carry
            // a non-null Id.
            FiltrosRapidosAlterados.Invoke(this, e);
            ClientesSelecionados = e.Filtros.Select(filtro => filtro.Id.Value).ToArray();
        }

        /// <summary>
        /// Only shows the customer button; rebuilding the view waits until initialization so the
        /// radio set by CarregaPreferencias does not trigger an early load.
        /// </summary>
        private async void Todos_Checked(object sender, RoutedEventArgs e)
        {
            BotaoClienteVisivel = true;
            if (_iniciado)
                await CarregaRelatorioAsync();
        }

        private async void Agrupar_Checked(object sender, RoutedEventArgs e)
        {
            BotaoClienteVisivel = false;
            if (_iniciado)
                await CarregaRelatorioAsync();
        }

        /// <summary>
        /// IsChecked.Value requires each radio to be true or false, not null. When neither radio is
        /// checked, the method throws.
        /// </summary>
        private IRelatorioCurvaABC GetRelatorio()
        {
            if (Todos.IsChecked.Value)
                return new Visualizacoes.RelatorioCurvaABCCliente(VirtualDatabase, ExibirPercentuais, PermiteCompartilhar, ClassificarPor, _classeA, _classeB, _classeC);

            if (Agrupar.IsChecked.Value)
                return new Visualizacoes.RelatorioCurvaABCClienteStatus(VirtualDatabase, ExibirPercentuais, PermiteCompartilhar, ClassificarPor, _classeA, _classeB, _classeC);

            throw new Exception("Relatório não encontrado");
        }

        /// <summary>
        /// Returns early when there are no sales. A new view is built when none exists or when its
        /// type no longer matches the checked radio. For example, a per-customer view while Agrupar
        /// is checked gets replaced by the status view. Otherwise the existing view is refreshed. A
        /// freshly built view receives its settings through its constructor and is not refreshed
        /// here.
        /// </summary>
        public async Task CarregaRelatorioAsync()
        {
            if (SemResultados())
                return;
            BuscaVisivel = false;
            if (_relatorio == null
                || (!Todos.IsChecked.Value && _relatorio is Visualizacoes.RelatorioCurvaABCCliente)
                || !Agrupar.IsChecked.Value && _relatorio is Visualizacoes.RelatorioCurvaABCClienteStatus)
            {
                _relatorio = GetRelatorio();
                RelatorioControl = (UserControl)_relatorio;

                _relatorio.FiltrosSelecionadosAlterados += Visualizacao_FiltrosSelecionadosAlterados;

                // Hides the search box each time the view reports new data.
                _relatorio.DadosAtualizados += (_, _) => { BuscaVisivel = false; };
                // The search toggle is shown only for views that support search, and it starts
                // unchecked.
                Pesquisar.Visibility = _relatorio.PermiteBusca ? Visibility.Visible : Visibility.Collapsed;
                BuscaVisivel = false;
                Pesquisar.IsChecked = false;
            }
            else
                await _relatorio.AtualizaAsync();

            // Sends empty filters to the host after each load, clearing any quick filters tied to
            // the previous data.
            FiltrosRapidosAlterados.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(null));
        }



        /// <summary>
        /// Assumes VirtualDatabase is set; a null database throws here.
        /// </summary>
        private bool SemResultados()
        {
            return !VirtualDatabase.Vendas.Any();
        }

        private void Mapa_BotaoClicado(object sender, EventArgs e)
        {
            NavegarParaModulo.Invoke(this, new NavegarModuloEventArgs(eModulo.MapaCurvaABC, null));
        }

        /// <summary>
        /// Needs an existing view whenever sales exist. The stored thresholds are pushed before
        /// AtualizaAsync so the refresh uses them, and preferences are written only after the
        /// refresh succeeds.
        /// </summary>
        public async Task Atualiza()
        {
            if (SemResultados())
                return;

            _relatorio.ClasseA = _classeA;
            _relatorio.ClasseB = _classeB;
            _relatorio.ClasseC = _classeC;

            await _relatorio.AtualizaAsync();

            SalvaPreferencias();
        }

        private void SalvaPreferencias()
        {
            var preferencias = Preferencias.GetPreferencias();

            preferencias.CurvaABC_Relatorio_ClasseA = _classeA;
            preferencias.CurvaABC_Relatorio_ClasseB = _classeB;
            preferencias.CurvaABC_Relatorio_ClasseC = _classeC;
            preferencias.CurvaABC_Relatorio_Agrupamento = Agrupar.IsChecked.Value ? eAgrupamentoRelatorioCurvaABC.Agrupado : eAgrupamentoRelatorioCurvaABC.Todos;
            preferencias.CurvaABC_Relatorio_ExibirPercentual = ExibirPercentuais;
            preferencias.CurvaABC_Relatorio_PainelClienteVisivel = BotaoClienteClicado;
        }

        /// <summary>
        /// Stores state when the control leaves the visual tree; Dispose holds no cleanup.
        /// </summary>
        private void UserControl_Unloaded(object sender, RoutedEventArgs e)
        {
            SalvaPreferencias();
        }

        public void Dispose()
        {
        }

        /// <summary>
        /// The original sender is forwarded unchanged, not this control.
        /// </summary>
        private void PainelCliente_AdicionarAba(object sender, AdicionarAbaEventArgs e)
            => AdicionarAba?.Invoke(sender, e);

        /// <summary>
        /// Changes raised before initialization, such as those caused by CarregaPreferencias
        /// setting FaixaABC, are ignored. After that, the fields are updated first because Atualiza
        /// reads them. Errors are caught here because this async void handler has no caller to
        /// receive them.
        /// </summary>
        private async void SeletorABCControl_PercentuaisAlterados(object sender, Controls.SeletorABC.PercentuaisAlteradosEventArgs e)
        {
            if (!_iniciado) return;
            _classeA = e.ClasseA;
            _classeB = e.ClasseB;
            _classeC = e.ClasseC;

            try
            {
                await Atualiza();
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Curva ABC]: Erro ao alterar percentuais");
                MessageBox.Show("Desculpe, houve um erro ao atualizar esse relatório.\n\nCaso o problema persiste, tente reinstalar o Cyreren BI.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void Busca_BuscaFechada(object sender, EventArgs e)
        {
            BuscaVisivel = false;
        }

        private void PainelClienteControl_BotaoFecharClicado(object sender, EventArgs e)
        {
          // Clearing the click flag also hides the panel through PainelClienteVisivel.
          BotaoClienteClicado = false;
        }

        /// <summary>
        /// Assigning ClassificarPor refreshes the report through its setter, and the choice is then
        /// saved at once. Errors from that asynchronous refresh are handled inside
        /// OnClassificarPorChanged; this catch covers the synchronous steps and saving.
        /// </summary>
        private void BotaoSelecaoVisualizar_SelecaoAlterada(object sender, EventArgs e)
        {
            try
            {
                if (!_iniciado) return;
                ClassificarPor = BotaoSelecaoVisualizar.TipoSelecao;
                var preferencias = Preferencias.GetPreferencias();
                preferencias.CurvaABC_Relatorio_ClassificarPor = ClassificarPor;
                preferencias.Salvar();
            }
            catch (Exception ex)
            {
                Log.Error(ex, "[Curva ABC]: Erro ao selecionar opção de valor");
                MessageBox.Show("Desculpe, houve um erro ao atualizar esse relatório.\n\nCaso o problema persiste, tente reinstalar o Cyreren BI.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Does nothing when no view exists yet; otherwise the view writes the Excel file to the
        /// given path.
        /// </summary>
        private async Task SaveExcel(string caminho)
        {
            if (_relatorio == null) return;
            await _relatorio.SaveExcelFile(caminho);
        }
    }
}
