/*
 * Shows how a portfolio of clients or cities splits into five activity categories, as a segment
 * chart with per-category counts and descriptions beside a report view that can be swapped for
 * another. On Loaded it reads preferences and any module configuration, picks the report type,
 * loads the activity list from AtividadeService for the selected end date and period, and counts
 * it for the chart. It then builds the report view for that type and places it in GridModulo.
 * Later changes to the type, the percentage option or a category flag rerun parts of that
 * pipeline, all sharing _tiposAtividades as their data. A guard flag keeps the setters that run
 * during load from rebuilding early. On Unloaded the chosen type, client panel state and
 * percentage option are copied back into the preferences object.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using ValraRen.Controls.SegmentChart;
using Cyreren.Helpers.Datas;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Modulos;
using ValraRen.Views.Modulos.AberturasEPerdas;
using ValraRen.Views.Modulos.Clientes.Atividade.Visualizacoes;
using Cyreren.Services.Model;
using Cyreren.Helpers.Extensions;
using eTipoRelatorio = ValraRen.Views.Modulos.Clientes.Atividade.eTipoRelatorio;

namespace ValraRen.Views.Modulos.Clientes.Atividade
{
    public partial class RelatorioComposicaoCarteira : UserControl, System.ComponentModel.INotifyPropertyChanged, IModulo, IDisposable
    {
        /// <summary>
        /// May be null, because the two-argument constructor passes null; only when it is a
        /// ConfiguracoesRelatorioComposicaoCarteira does it supply the initial report type, the
        /// shown categories and Periodo.
        /// </summary>
        private readonly IConfiguracoesModulo _configuracoes;
        private IPreferencias _preferencias;
        /// <summary>
        /// One entry per client or city, each with its activity category; null until
        /// CarregaTiposAtividades first runs, and replaced by a new list on each reload, so the
        /// chart and the report must both be refreshed from the new list.
        /// </summary>
        private List<IElementoTipoAtividade> _tiposAtividades;
        /// <summary>
        /// Set only at the end of a successful UserControl_Loaded; if loading throws it stays
        /// false, and the type, percentage and category handlers keep returning at once.
        /// </summary>
        private bool _moduloIniciado;
        #region Propriedades
        private bool _permiteCompartilhar;
        public bool PermiteCompartilhar
        {
            get => _permiteCompartilhar;
            private set
            {
                if (_permiteCompartilhar == value) return;
                _permiteCompartilhar = value;
                OnPropertyChanged(nameof(PermiteCompartilhar));
            }
        }
        /// <summary>
        /// Exposes the private SaveExcel as a delegate so the host can export without reaching the
        /// report; the export does nothing while no report has been built.
        /// </summary>
        public Func<string, Task> CreateExcelFile => SaveExcel;
        public Action CopiarConteudo => Relatorio.CopiarConteudoParaAreaDeTransferencia;
        public string NomeModuloCompartilhamento => Relatorio?.Nome ?? "";

        private IRelatorioAtividade _relatorio;
        public IRelatorioAtividade Relatorio
        {
            get => _relatorio;
            private set
            {
                // CopiarConteudo and NomeModuloCompartilhamento are computed from the report and
                // have no setters, so their change notices are raised here along with Relatorio's
                // own.
                if (Equals(_relatorio, value)) return;
                _relatorio = value;
                OnPropertyChanged(nameof(CopiarConteudo));
                OnPropertyChanged(nameof(NomeModuloCompartilhamento));
                OnPropertyChanged(nameof(Relatorio));
            }
        }

        private bool _buscaVisivel;
        public bool BuscaVisivel
        {
            get => _buscaVisivel;
            set
            {
                if (_buscaVisivel == value) return;
                _buscaVisivel = value;
                OnPropertyChanged(nameof(BuscaVisivel));
            }
        }

        private Database _virtualDatabase;
        public Database VirtualDatabase
        {
            get => _virtualDatabase;
            private set
            {
                if (Equals(_virtualDatabase, value)) return;
                _virtualDatabase = value;
                // PossuiResultado is derived from the database, so it is announced whenever the
                // database is replaced.
                OnPropertyChanged(nameof(PossuiResultado));
                OnPropertyChanged(nameof(VirtualDatabase));
            }
        }

        private eTipoRelatorio _tipoRelatorio;
        public eTipoRelatorio TipoRelatorio
        {
            get => _tipoRelatorio;
            set
            {
                if (_tipoRelatorio == value) return;
                _tipoRelatorio = value;
                OnTipoRelatorioChanged();
                OnPropertyChanged(nameof(TipoRelatorio));
            }
        }

        public void OnTipoRelatorioChanged()
        {
            // This guard matters during load. IniciaRelatorioPadrao sets TipoRelatorio before
            // _tiposAtividades is filled, and CarregaGrafico would then count over a null list.
            // Once the module has started, a type change redraws the chart and rebuilds the report
            // from an activity list reloaded for the new type.
            if (!_moduloIniciado) return;
            // Exceptions are logged and not rethrown, so the property setter never throws; if a
            // later step fails, the steps that already ran keep their results.
            try
            {
                CarregaTiposAtividades();
                CarregaGrafico(_tiposAtividades);
                CarregaRelatorio();
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Atividade de cliente]: Erro ao carregar relatório");
            }
        }

        /// <summary>
        /// Builds a new list, with freshly looked-up icons, on every read.
        /// </summary>
        public List<TipoRelatorioItem> TiposRelatorios => GetTiposRelatorios();

        private bool _exibirPercentuais;
        public bool ExibirPercentuais
        {
            get => _exibirPercentuais;
            set
            {
                if (_exibirPercentuais == value) return;
                _exibirPercentuais = value;
                OnExibirPercentuaisChanged();
                OnPropertyChanged(nameof(ExibirPercentuais));
            }
        }

        public void OnExibirPercentuaisChanged()
        {
            // The percentage option is passed to the report's constructor in GetRelatorio, so
            // toggling it rebuilds the whole report; the activity list and chart are left as they
            // are.
            if (!_moduloIniciado) return;
            try
            {
                CarregaRelatorio();
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Atividade de cliente]: Erro ao carregar relatório");
            }
        }

        private bool _painelConfiguracoesVisivel;
        public bool PainelConfiguracoesVisivel
        {
            get => _painelConfiguracoesVisivel;
            set
            {
                if (_painelConfiguracoesVisivel == value) return;
                _painelConfiguracoesVisivel = value;
                OnPainelConfiguracoesVisivelChanged();
                OnPropertyChanged(nameof(PainelConfiguracoesVisivel));
            }
        }

        /// <summary>
        /// True only when the current report allows client details and the user has opened the
        /// panel; both setters below announce it.
        /// </summary>
        public bool PainelClienteVisivel => BotaoClienteVisivel && BotaoClienteClicado;

        private bool _botaoClienteVisivel;
        public bool BotaoClienteVisivel
        {
            get => _botaoClienteVisivel;
            set
            {
                if (_botaoClienteVisivel == value) return;
                _botaoClienteVisivel = value;
                OnPropertyChanged(nameof(PainelClienteVisivel));
                OnPropertyChanged(nameof(BotaoClienteVisivel));
            }
        }

        private bool _botaoClienteClicado;
        public bool BotaoClienteClicado
        {
            get => _botaoClienteClicado;
            set
            {
                if (_botaoClienteClicado == value) return;
                _botaoClienteClicado = value;
                OnPropertyChanged(nameof(PainelClienteVisivel));
                OnBotaoClienteClicadoChanged();
                OnPropertyChanged(nameof(BotaoClienteClicado));
            }
        }

        /// <summary>
        /// All five category flags start true, so without a configuration every category is shown.
        /// </summary>
        private bool _ativosVisiveis = true;
        public bool AtivosVisiveis
        {
            get => _ativosVisiveis;
            set
            {
                if (_ativosVisiveis == value) return;
                _ativosVisiveis = value;
                OnAtivosVisiveisChanged();
                OnPropertyChanged(nameof(AtivosVisiveis));
            }
        }

        private bool _novosVisiveis = true;
        public bool NovosVisiveis
        {
            get => _novosVisiveis;
            set
            {
                if (_novosVisiveis == value) return;
                _novosVisiveis = value;
                OnNovosVisiveisChanged();
                OnPropertyChanged(nameof(NovosVisiveis));
            }
        }

        private bool _recuperadosVisiveis = true;
        public bool RecuperadosVisiveis
        {
            get => _recuperadosVisiveis;
            set
            {
                if (_recuperadosVisiveis == value) return;
                _recuperadosVisiveis = value;
                OnRecuperadosVisiveisChanged();
                OnPropertyChanged(nameof(RecuperadosVisiveis));
            }
        }

        private bool _quaseInativosVisiveis = true;
        public bool QuaseInativosVisiveis
        {
            get => _quaseInativosVisiveis;
            set
            {
                if (_quaseInativosVisiveis == value) return;
                _quaseInativosVisiveis = value;
                OnQuaseInativosVisiveisChanged();
                OnPropertyChanged(nameof(QuaseInativosVisiveis));
            }
        }

        private bool _inativosVisiveis = true;
        public bool InativosVisiveis
        {
            get => _inativosVisiveis;
            set
            {
                if (_inativosVisiveis == value) return;
                _inativosVisiveis = value;
                OnInativosVisiveisChanged();
                OnPropertyChanged(nameof(InativosVisiveis));
            }
        }

        /// <summary>
        /// Ids picked in the report's quick filters; the check compares array references, so a new
        /// array with the same ids still raises a change.
        /// </summary>
        private int[] _clientesSelecionados;
        public int[] ClientesSelecionados
        {
            get => _clientesSelecionados;
            set
            {
                if (Equals(_clientesSelecionados, value)) return;
                _clientesSelecionados = value;
                OnPropertyChanged(nameof(ClientesSelecionados));
            }
        }

        private int _ativos;
        public int Ativos
        {
            get => _ativos;
            private set
            {
                if (_ativos == value) return;
                _ativos = value;
                OnPropertyChanged(nameof(PossuiAtivos));
                OnPropertyChanged(nameof(Ativos));
            }
        }

        private int _novos;
        public int Novos
        {
            get => _novos;
            private set
            {
                if (_novos == value) return;
                _novos = value;
                OnPropertyChanged(nameof(PossuiNovos));
                OnPropertyChanged(nameof(Novos));
            }
        }

        private int _recuperados;
        public int Recuperados
        {
            get => _recuperados;
            private set
            {
                if (_recuperados == value) return;
                _recuperados = value;
                OnPropertyChanged(nameof(PossuiRecuperados));
                OnPropertyChanged(nameof(Recuperados));
            }
        }

        private int _quaseInativos;
        public int QuaseInativos
        {
            get => _quaseInativos;
            private set
            {
                if (_quaseInativos == value) return;
                _quaseInativos = value;
                OnPropertyChanged(nameof(PossuiQuaseInativos));
                OnPropertyChanged(nameof(QuaseInativos));
            }
        }

        private int _inativos;
        public int Inativos
        {
            get => _inativos;
            private set
            {
                if (_inativos == value) return;
                _inativos = value;
                OnPropertyChanged(nameof(PossuiInativos));
                OnPropertyChanged(nameof(Inativos));
            }
        }

        /// <summary>
        /// GetTiposSelecionados uses these to leave out categories that have no entries.
        /// </summary>
        public bool PossuiAtivos => Ativos != 0;
        public bool PossuiNovos => Novos != 0;
        public bool PossuiRecuperados => Recuperados != 0;
        public bool PossuiQuaseInativos => QuaseInativos != 0;
        public bool PossuiInativos => Inativos != 0;

        private string _descricaoAtivos;
        public string DescricaoAtivos
        {
            get => _descricaoAtivos;
            set
            {
                if (string.Equals(_descricaoAtivos, value)) return;
                _descricaoAtivos = value;
                OnPropertyChanged(nameof(DescricaoAtivos));
            }
        }

        private string _descricaoNovos;
        public string DescricaoNovos
        {
            get => _descricaoNovos;
            set
            {
                if (string.Equals(_descricaoNovos, value)) return;
                _descricaoNovos = value;
                OnPropertyChanged(nameof(DescricaoNovos));
            }
        }

        private string _descricaoRecuperados;
        public string DescricaoRecuperados
        {
            get => _descricaoRecuperados;
            set
            {
                if (string.Equals(_descricaoRecuperados, value)) return;
                _descricaoRecuperados = value;
                OnPropertyChanged(nameof(DescricaoRecuperados));
            }
        }

        private string _descricaoQuaseInativos;
        public string DescricaoQuaseInativos
        {
            get => _descricaoQuaseInativos;
            set
            {
                if (string.Equals(_descricaoQuaseInativos, value)) return;
                _descricaoQuaseInativos = value;
                OnPropertyChanged(nameof(DescricaoQuaseInativos));
            }
        }

        private string _descricaoInativos;
        public string DescricaoInativos
        {
            get => _descricaoInativos;
            set
            {
                if (string.Equals(_descricaoInativos, value)) return;
                _descricaoInativos = value;
                OnPropertyChanged(nameof(DescricaoInativos));
            }
        }

        /// <summary>
        /// Opening the settings panel closes the client panel, and OnBotaoClienteClicadoChanged
        /// does the reverse; closing either one does nothing further, so the pair never bounces
        /// back and forth.
        /// </summary>
        public void OnPainelConfiguracoesVisivelChanged()
        {
            if (PainelConfiguracoesVisivel)
                BotaoClienteClicado = false;
        }

        public void OnBotaoClienteClicadoChanged()
        {
            if (BotaoClienteClicado)
                PainelConfiguracoesVisivel = false;
        }

        /// <summary>
        /// The setter calls this without waiting; it returns at the first await, so the setter's
        /// own change notice is raised before the report has finished updating.
        /// </summary>
        public async void OnAtivosVisiveisChanged()
        {
            await OpcaoSelecionadaAsync();
        }

        public async void OnNovosVisiveisChanged()
        {
            await OpcaoSelecionadaAsync();
        }

        public async void OnRecuperadosVisiveisChanged()
        {
            await OpcaoSelecionadaAsync();
        }

        public async void OnQuaseInativosVisiveisChanged()
        {
            await OpcaoSelecionadaAsync();
        }

        public async void OnInativosVisiveisChanged()
        {
            await OpcaoSelecionadaAsync();
        }
        #endregion
        #region Eventos
        /// <summary>
        /// Raised with the report's own filter events, and with null filters each time a new report
        /// is built.
        /// </summary>
        public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosRapidosAlterados;
        public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;
        public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;
        public event System.ComponentModel.PropertyChangedEventHandler PropertyChanged;
        public event EventHandler<NavegarModuloEventArgs> NavegarParaModulo;
        #endregion

        /// <summary>
        /// Without a configuration, the report type comes from the saved preferences and all
        /// categories stay visible.
        /// </summary>
        public RelatorioComposicaoCarteira(Database virtualDatabase, bool permiteExportar)
            : this(virtualDatabase, permiteExportar, null)
        { }

        public RelatorioComposicaoCarteira(Database virtualDatabase, bool permiteExportar,
            IConfiguracoesModulo configuracoes)
        {
            // Runs first so the named elements from the XAML exist before any property raises a
            // change.
            InitializeComponent();

            VirtualDatabase = virtualDatabase;
            PermiteCompartilhar = permiteExportar;
            _configuracoes = configuracoes;
        }

        #region Eventos de tela
        /// <summary>
        /// The order matters: preferences must be read before IniciaRelatorioPadrao uses them, the
        /// type must be set before CarregaTiposAtividades chooses clients or cities, the flags from
        /// CarregaTiposSelecionados must be in place before the chart and report filter by them,
        /// and the list must exist before it is counted. Setting the flags here calls
        /// OpcaoSelecionadaAsync, which returns at once because the module is not started yet. WPF
        /// raises Loaded again whenever the control re-enters the visual tree, and the whole
        /// sequence then runs again.
        /// </summary>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            try
            {
                Serilog.Log.Information("[Atividade de cliente]: Iniciando...");

                _preferencias = Preferencias.GetPreferencias();
                IniciaRelatorioPadrao();
                CarregaTiposAtividades();
                CarregaTiposSelecionados();
                CarregaGrafico(_tiposAtividades);
                CarregaRelatorio();
                CarregaAlertaVendasAntigas();

                _moduloIniciado = true;

                Serilog.Log.Information("[Atividade de cliente]: Iniciado");
            }
            catch (Exception ex)
            {
                Serilog.Log.Error(ex, "[Atividade de cliente]: Erro ao iniciar");
                // After a failure the module stays not started, so later changes to the type,
                // percentage option or category flags do nothing.
                MessageBox.Show(
                    "Ocorreu um erro ao iniciar esse relatório. Se o problema persistir, tente reinstalar o Cyreren BI.",
                    "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        private void CarregaTiposAtividades()
        {
            IElementoFiltro elementoFiltro;
            // Both client report types read Cliente elements, and both city types read Cidade
            // elements.
            if (TipoRelatorio is eTipoRelatorio.Cliente or eTipoRelatorio.ClienteAgrupadoAtividade)
                elementoFiltro = new ValraRen.Model.Elemento.Cliente(VirtualDatabase);
            else
                elementoFiltro = new ValraRen.Model.Elemento.Cidade(VirtualDatabase);

            // The activity of every element is computed at the selected end date within the chosen
            // and permitted periods. The returns option is read through
            // Preferencias.GetPreferencias() here, not from _preferencias.
            _tiposAtividades = AtividadeService.GetAtividadeNaData
                (elementoFiltro, VirtualDatabase.DataFinalSelecionada, VirtualDatabase.PeriodoSelecionado, VirtualDatabase.PeriodoPermitido, ConfiguracoesAtividade.GetFromPreferences(), Preferencias.GetPreferencias().DesconsiderarDevolucoes).ToList<IElementoTipoAtividade>();
        }

        /// <summary>
        /// The five counts cover the whole list whatever the visibility flags are, so the Possui
        /// values and the descriptions include hidden categories; only the segment values below are
        /// zeroed for them.
        /// </summary>
        private void CarregaGrafico(List<IElementoTipoAtividade> atividade)
        {
            Ativos = atividade.Count(tipo => tipo.TipoAtividade == eTipoAtividade.Ativo);
            Novos = atividade.Count(tipo => tipo.TipoAtividade == eTipoAtividade.Novo);
            Recuperados = atividade.Count(tipo => tipo.TipoAtividade == eTipoAtividade.Recuperado);
            QuaseInativos = atividade.Count(tipo => tipo.TipoAtividade == eTipoAtividade.QuaseInativo);
            Inativos = atividade.Count(tipo => tipo.TipoAtividade == eTipoAtividade.Inativo);

            // Segments are produced only if at least one visible category has entries; with Ativos
            // at 5 but hidden and every other count at 0, the chart gets an empty list.
            bool PossuiClientes()
            {
                if (AtivosVisiveis && Ativos > 0) return true;
                if (NovosVisiveis && Novos > 0) return true;
                if (RecuperadosVisiveis && Recuperados > 0) return true;
                if (QuaseInativosVisiveis && QuaseInativos > 0) return true;
                if (InativosVisiveis && Inativos > 0) return true;
                return false;
            }

            // The size of the whole list is the denominator of every percentage, e.g. 50 active
            // among 200 entries gives 25%.
            double total = atividade.Count;
            // The city report types use the feminine word forms and the client types the masculine
            // ones.
            eGenero generoPluralUnico = TipoRelatorio is eTipoRelatorio.Cidade or eTipoRelatorio.CidadeAgrupadaAtividade
                ? eGenero.Feminino
                : eGenero.Masculino;

            DescricaoAtivos = GetDescricao(Ativos, (int)total, generoPluralUnico, "ativo", "ativos", "ativa", "ativas");
            DescricaoNovos = GetDescricao(Novos, (int)total, generoPluralUnico, "novo", "novos", "nova", "novas");
            DescricaoRecuperados = GetDescricao(Recuperados, (int)total, generoPluralUnico, "recuperado", "recuperados", "recuperada", "recuperadas");
            DescricaoQuaseInativos = GetDescricao(QuaseInativos, (int)total, generoPluralUnico, "quase inativo", "quase inativos", "quase inativa", "quase inativas");
            DescricaoInativos = GetDescricao(Inativos, (int)total, generoPluralUnico, "inativo", "inativos", "inativa", "inativas");

            // When shown, there are always five segments in this fixed order; a hidden category
            // keeps its segment with value 0 instead of being removed.
            Segmentos = PossuiClientes() ? new List<Segment>
            {
                new()
                {
                    // FindResource throws if a color key cannot be found in the control's
                    // resources.
                    Nome = "Ativos",
                    Valor = AtivosVisiveis ? Ativos : 0,
                    Cor = (Brush)FindResource("AtividadeAtivo")
                },
                new()
                {
                    Nome = "Novos",
                    Valor = NovosVisiveis ? Novos: 0,
                    Cor = (Brush)FindResource("AtividadeNovo")
                },
                new()
                {
                    Nome = "Recuperados",
                    Valor = RecuperadosVisiveis ? Recuperados : 0,
                    Cor = (Brush)FindResource("AtividadeRecuperado")
                },
                new()
                {
                    Nome = "Quase inativos",
                    Valor = QuaseInativosVisiveis ? QuaseInativos : 0,
                    Cor = (Brush)FindResource("AtividadeQuaseInativo")
                },
                new()
                {
                    Nome = "Inativos",
                    Valor = InativosVisiveis ? Inativos : 0,
                    Cor = (Brush)FindResource("AtividadeInativo")
                },
            } : new List<Segment>();

        }

        /// <summary>
        /// Builds a label such as "ativa (25%)": the word form chosen by count and gender, then the
        /// share of the total.
        /// </summary>
        private string GetDescricao(int quantidade, int total, eGenero genero, string nomeMasculinoSingular, string nomeMasculinoPlural, string nomeFemininoSingular, string nomeFemininoPlural)
        {
            string GetNome()
            {
                // Only exactly one entry takes the singular, so zero uses the plural, e.g.
                // "inativos".
                if (quantidade == 1)
                    return genero == eGenero.Feminino ? nomeFemininoSingular : nomeMasculinoSingular;
                return genero == eGenero.Feminino ? nomeFemininoPlural : nomeMasculinoPlural;
            }
            // The division is done in double, so 1 of 4 gives 0.25, formatted with the current
            // culture's percent pattern; when total is 0 the result is NaN and is formatted rather
            // than throwing.
            var percentual = (quantidade / Convert.ToDouble(total)).ToString("p");
            return $"{GetNome()} ({percentual})";
        }
        private void CarregaTiposSelecionados()
        {
            // Without this configuration type the flags keep their current values; with it, any
            // category missing from TiposAtividades is hidden.
            if (_configuracoes is not ConfiguracoesRelatorioComposicaoCarteira config) return;
            AtivosVisiveis = config.TiposAtividades.Contains(eTipoAtividade.Ativo);
            NovosVisiveis = config.TiposAtividades.Contains(eTipoAtividade.Novo);
            RecuperadosVisiveis = config.TiposAtividades.Contains(eTipoAtividade.Recuperado);
            QuaseInativosVisiveis = config.TiposAtividades.Contains(eTipoAtividade.QuaseInativo);
            InativosVisiveis = config.TiposAtividades.Contains(eTipoAtividade.Inativo);
        }

        /// <summary>
        /// Four entries, one per report type; the two client types share one icon and the two city
        /// types share the other.
        /// </summary>
        private static List<TipoRelatorioItem> GetTiposRelatorios() => new()
        {
            new TipoRelatorioItem
            {
                Imagem = (ImageSource)Application.Current.FindResource("IconeClientes"),
                TipoRelatorio = eTipoRelatorio.Cliente,
                Descricao = "Clientes"
            },
            new TipoRelatorioItem
            {
                Imagem = (ImageSource)Application.Current.FindResource("IconeClientes"),
                TipoRelatorio = eTipoRelatorio.ClienteAgrupadoAtividade,
                Descricao = "Clientes agrupados por atividade"
            },
            new TipoRelatorioItem
            {
                Imagem = (ImageSource)Application.Current.FindResource("IconeCidades"),
                TipoRelatorio = eTipoRelatorio.Cidade,
                Descricao = "Cidades"
            },
            new TipoRelatorioItem
            {
                Imagem = (ImageSource)Application.Current.FindResource("IconeCidades"),
                TipoRelatorio = eTipoRelatorio.CidadeAgrupadaAtividade,
                Descricao = "Cidades agrupadas por atividade"
            },
        };

        private void IniciaRelatorioPadrao()
        {
            eTipoRelatorio? GetRelatorioDoParametro()
            {
                // Returning null lets the saved preference decide in the line below.
                if (_configuracoes is not ConfiguracoesRelatorioComposicaoCarteira config) return null;
                return config.TipoRelatorio;
            }

            // A type in the configuration takes precedence over the saved one; the setter's reload
            // is skipped here because the module is not started yet.
            TipoRelatorio = GetRelatorioDoParametro() ?? _preferencias.Atividade_ComposicaoCarteira_TipoRelatorio;
            // Setting this to true also closes the settings panel through
            // OnBotaoClienteClicadoChanged.
            BotaoClienteClicado = Preferencias.GetPreferencias().Atividade_ComposicaoCarteira_PainelClienteVisivel;
            ExibirPercentuais = Preferencias.GetPreferencias().Atividade_ComposicaoCarteira_ExibirPercentuais;
        }
        #endregion
        #region Métodos privados
        private IRelatorioAtividade GetRelatorio()
        {
            // Every entry is constructed before the lookup, so each call creates all four report
            // views from the same list, categories and options and keeps only the one for
            // TipoRelatorio; a type with no entry would throw KeyNotFoundException.
            return new Dictionary<eTipoRelatorio, IRelatorioAtividade>
            {
                [eTipoRelatorio.Cliente] = new RelatorioAtividadeCliente(VirtualDatabase, _tiposAtividades, GetTiposSelecionados(), PermiteCompartilhar, ExibirPercentuais),
                [eTipoRelatorio.ClienteAgrupadoAtividade] = new RelatorioAtividadeClienteStatus(VirtualDatabase, _tiposAtividades, GetTiposSelecionados(), PermiteCompartilhar, ExibirPercentuais),
                [eTipoRelatorio.Cidade] = new RelatorioAtividadeCidade(VirtualDatabase, _tiposAtividades, GetTiposSelecionados(), PermiteCompartilhar, ExibirPercentuais),
                [eTipoRelatorio.CidadeAgrupadaAtividade] = new RelatorioAtividadeCidadeStatus(VirtualDatabase, _tiposAtividades, GetTiposSelecionados(), PermiteCompartilhar, ExibirPercentuais),
            }[TipoRelatorio];
        }

        private void Busca_BuscaAtualizada(object sender, EventArgs e)
        {
            // Does nothing until a report exists.
            Relatorio?.Busca(Busca.Valor);
        }

        private void Visualizacao_FiltrosSelecionadosAlterados(object sender, FiltrosSelecionadosRelatorioEventArgs e)
        {
            // Forwards the report's event to the host with the report as sender, then keeps the
            // picked ids.
            FiltrosRapidosAlterados.Invoke(sender, e);
            ClientesSelecionados = e.Filtros.Select(filtro => filtro.Id.Value).ToArray();
        }

        public void CarregaRelatorio()
        {
            // Cleared in finally, so the flag is reset even when building the report throws.
            EstaProcessando = true;
            try
            {
                // The new report starts unfiltered, so the previous search text is cleared.
                Busca.Limpar();

                Relatorio = GetRelatorio();
                GridModulo.Content = Relatorio;
                // Handlers are attached to the new report only; the replaced report keeps whatever
                // handlers were added to it.
                Relatorio.FiltrosSelecionadosAlterados += Visualizacao_FiltrosSelecionadosAlterados;
                // The search box is also cleared whenever the report reports new data, because its
                // rows are replaced.
                Relatorio.DadosAtualizados += (_, _) => { Busca.Limpar(); };

                // Hides the client panel toggle for report types that have no client detail, which
                // also closes the panel through PainelClienteVisivel.
                BotaoClienteVisivel = Relatorio.PermiteVisualizarDetalheCliente;
                Pesquisar.Visibility = Relatorio.PermiteBusca ? Visibility.Visible : Visibility.Collapsed;

                // Null filters tell the host that the new report starts with no quick filters
                // selected.
                FiltrosRapidosAlterados?.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(null));
            }
            catch
            {
                throw;
            }
            finally
            {
                EstaProcessando = false;
            }
        }

        /// <summary>
        /// Refreshes data for new parameters without rebuilding the report: the list is reloaded on
        /// the calling thread, then the report update runs on a pool thread while the chart is
        /// recounted on the dispatcher, and both are awaited.
        /// </summary>
        public async Task Atualiza()
        {
            // Does nothing before the first report has been built.
            if (Relatorio == null) return;

            CarregaTiposAtividades();
            CarregaAlertaVendasAntigas();

            await Task.WhenAll(
                Task.Run(async () => await Relatorio.AtualizaTiposSelecionadosAsync(GetTiposSelecionados(), _tiposAtividades)),
                Dispatcher.InvokeAsync(() => CarregaGrafico(_tiposAtividades)).Task);
        }

        private void UserControl_Unloaded(object sender, RoutedEventArgs e)
        {
            // Copies the three view choices into the preferences object read on load, so the next
            // opening starts with them.
            _preferencias.Atividade_ComposicaoCarteira_TipoRelatorio = TipoRelatorio;
            _preferencias.Atividade_ComposicaoCarteira_PainelClienteVisivel = BotaoClienteClicado;
            _preferencias.Atividade_ComposicaoCarteira_ExibirPercentuais = ExibirPercentuais;
        }

        /// <summary>
        /// Reacts to a category flag change using the list already loaded: the report is told the
        /// new categories first, then the chart is recounted.
        /// </summary>
        private async Task OpcaoSelecionadaAsync()
        {
            // Returns during load and before a report exists, so the flags set by
            // CarregaTiposSelecionados do not trigger updates.
            if (!_moduloIniciado) return;
            if (Relatorio == null) return;

            await Relatorio.AtualizaTiposSelecionadosAsync(GetTiposSelecionados(), _tiposAtividades);
            CarregaGrafico(_tiposAtividades);
        }

        /// <summary>
        /// A category is included only when its flag is on and it has at least one entry; with
        /// Novos visible but a count of 0 it is left out. The order is always Ativo, Novo,
        /// Recuperado, QuaseInativo, Inativo.
        /// </summary>
        private eTipoAtividade[] GetTiposSelecionados()
        {
            List<eTipoAtividade> resultado = new List<eTipoAtividade>();
            if (AtivosVisiveis && PossuiAtivos) resultado.Add(eTipoAtividade.Ativo);
            if (NovosVisiveis && PossuiNovos) resultado.Add(eTipoAtividade.Novo);
            if (RecuperadosVisiveis && PossuiRecuperados) resultado.Add(eTipoAtividade.Recuperado);
            if (QuaseInativosVisiveis && PossuiQuaseInativos) resultado.Add(eTipoAtividade.QuaseInativo);
            if (InativosVisiveis && PossuiInativos) resultado.Add(eTipoAtividade.Inativo);
            return resultado.ToArray();
        }

        private async void PainelConfigurarAtividade_ParametrosAtualizados(object sender, EventArgs e)
        {
            // A change in the activity settings panel reloads data through Atualiza rather than
            // rebuilding the report.
            await Atualiza();
        }

        private void PainelConfigurarAtividade_BotaoFecharClicado(object sender, EventArgs e)
        {
            // Closing the settings panel does not reopen the client panel.
            PainelConfiguracoesVisivel = false;
        }

        public void Dispose()
        { }

        private void PainelCliente_AdicionarAba(object sender, AdicionarAbaEventArgs e)
        {
            AdicionarAba?.Invoke(sender, e);
        }

        private void Busca_BuscaFechada(object sender, EventArgs e)
        {
            BuscaVisivel = false;
        }

        private void CarregaAlertaVendasAntigas()
        {
            // Without a database the alert and date keep their current values.
            if (VirtualDatabase is null)
                return;

            // The alert is raised whenever the selected end date is not today, whether it lies in
            // the past or the future.
            AlertaVendasAntigas = VirtualDatabase.DataFinalSelecionada != DateTime.Today.ToDateOnly();
            DataFinal = VirtualDatabase.DataFinalSelecionada;
        }
        #endregion
        #region Métodos públicos
        private async Task SaveExcel(string caminho)
        {
            // Nothing is written while no report has been built.
            if (Relatorio == null) return;
            await Relatorio.SaveExcelFile(caminho);
        }

        private void PainelClienteControl_BotaoFecharClicado(object sender, EventArgs e)
        {
            // Closing the client panel does not reopen the settings panel.
            BotaoClienteClicado = false;
        }
        #endregion
        #region IRelatorio
        /// <summary>
        /// The members below are what the host reads to list, name and lay out this module.
        /// </summary>
        public eModulo TipoModulo => eModulo.RelatorioAtividadeComposicaoCarteira;

        public string Nome => "Atividade da Carteira";
        public ImageSource Icone => (ImageSource)FindResource("IconeMenuComposicaoCarteira");
        public bool PermiteFiltros => true;

        private bool _telaCheia;
        public bool TelaCheia
        {
            get => _telaCheia;
            set
            {
                if (_telaCheia == value) return;
                _telaCheia = value;
                OnPropertyChanged(nameof(TelaCheia));
            }
        }

        private bool _estaProcessando;
        public bool EstaProcessando
        {
            get => _estaProcessando;
            set
            {
                if (_estaProcessando == value) return;
                _estaProcessando = value;
                OnPropertyChanged(nameof(EstaProcessando));
            }
        }

        public bool PermiteData => true;

        private bool _telaGrande;
        public bool TelaGrande
        {
            get => _telaGrande;
            set
            {
                if (_telaGrande == value) return;
                _telaGrande = value;
                OnPropertyChanged(nameof(TelaGrande));
            }
        }

        /// <summary>
        /// With no database the module is treated as having results; otherwise only when there is
        /// at least one sale.
        /// </summary>
        public bool PossuiResultado => VirtualDatabase is null || VirtualDatabase.Vendas.Any();
        public double LarguraMinimaTelaGrande
        {
            get => _larguraMinimaTelaGrande;
            set
            {
                if (_larguraMinimaTelaGrande == value) return;
                _larguraMinimaTelaGrande = value;
                OnPropertyChanged(nameof(LarguraMinimaTelaGrande));
            }
        }

        private bool _alertaVendasAntigas;
        /// <summary>
        /// Default width used until the host sets another.
        /// </summary>
        private double _larguraMinimaTelaGrande = 1000;
        public bool AlertaVendasAntigas
        {
            get => _alertaVendasAntigas;
            set
            {
                if (_alertaVendasAntigas == value) return;
                _alertaVendasAntigas = value;
                OnPropertyChanged(nameof(AlertaVendasAntigas));
            }
        }

        private DateOnly _dataFinal;
        public DateOnly DataFinal
        {
            get => _dataFinal;
            set
            {
                if (_dataFinal == value) return;
                _dataFinal = value;
                OnPropertyChanged(nameof(DataFinal));
            }
        }

        /// <summary>
        /// Starts as an empty list so the chart binding never reads null.
        /// </summary>
        private IEnumerable<Segment> _segmentos = new List<Segment>();
        public IEnumerable<Segment> Segmentos
        {
            get => _segmentos;
            private set
            {
                // Compares references, and CarregaGrafico always assigns a new list, so every
                // recount raises a change.
                if (Equals(_segmentos, value)) return;
                _segmentos = value;
                OnPropertyChanged(nameof(Segmentos));
            }
        }

        /// <summary>
        /// Comes only from the module configuration and is null otherwise.
        /// </summary>
        private Periodo Periodo => _configuracoes is ConfiguracoesRelatorioComposicaoCarteira configuracoesRelatorioComposicaoCarteira ? configuracoesRelatorioComposicaoCarteira.Periodo : null;
        #endregion

        protected void OnPropertyChanged(string propertyName)
        {
            // Raised on the calling thread; from Atualiza the chart recount runs through the
            // dispatcher, so its notices come from there.
            PropertyChanged?.Invoke(this, new System.ComponentModel.PropertyChangedEventArgs(propertyName));
        }
    }
}
