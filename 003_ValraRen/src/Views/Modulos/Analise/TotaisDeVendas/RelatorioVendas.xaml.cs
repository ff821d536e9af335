/*
 * A WPF user control that shows one sales-totals report at a time, picked by a selection type and
 * built from the Database given to the constructor. On load it takes the starting type from the
 * module settings or from saved preferences, builds the report through
 * TipoRelatorioVendasServices, puts it in GridModulo and forwards its events. Picking another type
 * in BotaoSelecaoExibir rebuilds the report, clears the search and quick filters, and saves the
 * type. The _iniciando flag holds back preference writes and selection handling until the first
 * load ends. Export and copy go to whichever report is current.
 */
#nullable disable

using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Controls.Simple;
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using Database = ValraRen.VirtualDatabase.DataModel.Database;

namespace ValraRen.Views.Modulos.Analise.TotaisDeVendas;

public partial class RelatorioVendas : UserControl, IModulo, IDisposable, INotifyPropertyChanged
{
    /// <summary>
    /// Set only by CarregaTipo when the module settings are ConfiguracoesRelatorioVendas; when set,
    /// GetTipoPesquisaPadrao uses it instead of the saved preference.
    /// </summary>
    private eTipoSelecao? _tipoInicial;

    public event EventHandler<NavegarModuloEventArgs>? NavegarParaModulo;
    public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosRapidosAlterados;
    public event EventHandler<DataSelecionadaRelatorioEventArgs>? DataSelecionada;
    public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;
    public event PropertyChangedEventHandler? PropertyChanged;

    private readonly IConfiguracoesModulo? _configuracoesModulo;

    public string Nome => "Totais de Vendas";
    public eModulo TipoModulo => eModulo.RelatorioVendas;
    public ImageSource Icone => (ImageSource)FindResource("IconeMenuRelatorioVendas");
    public bool PermiteFiltros => true;

    private IRelatorioVendas? _relatorio;
    /// <summary>
    /// Besides Relatorio, the setter also raises CopiarConteudo and NomeModuloCompartilhamento,
    /// because both are read through the current report, so bound hosts pick up the new one.
    /// </summary>
    public IRelatorioVendas? Relatorio
    {
        get => _relatorio;
        private set
        {
            if (Equals(_relatorio, value)) return;
            _relatorio = value;
            OnPropertyChanged(nameof(CopiarConteudo));
            OnPropertyChanged(nameof(NomeModuloCompartilhamento));
            OnPropertyChanged(nameof(Relatorio));
        }
    }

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
    /// These hand out delegates to private methods that check Relatorio when they are called, so a
    /// host can take them before any report exists.
    /// </summary>
    public Func<string, Task>? CreateExcelFile => SaveExcel;
    public Action? CopiarConteudo => Copiar;
    /// <summary>
    /// Empty string while no report has been built.
    /// </summary>
    public string NomeModuloCompartilhamento => Relatorio?.Nome ?? "";

    private Database? _virtualDatabase;
    /// <summary>
    /// The setter also raises PossuiResultado, since that value is worked out from the database.
    /// </summary>
    public Database? VirtualDatabase
    {
        get => _virtualDatabase;
        set
        {
            if (Equals(_virtualDatabase, value)) return;
            _virtualDatabase = value;
            OnPropertyChanged(nameof(PossuiResultado));
            OnPropertyChanged(nameof(VirtualDatabase));
        }
    }

    private bool _painelVisivel;
    public bool PainelVisivel
    {
        get => _painelVisivel;
        set
        {
            if (_painelVisivel == value) return;
            _painelVisivel = value;
            OnPropertyChanged(nameof(PainelVisivel));
        }
    }

    private bool _possuiPainel;
    public bool PossuiPainel
    {
        get => _possuiPainel;
        set
        {
            if (_possuiPainel == value) return;
            _possuiPainel = value;
            OnPropertyChanged(nameof(PossuiPainel));
        }
    }

    private eTipoSelecao _tipoRelatorioAtual;
    /// <summary>
    /// The hook runs before the change notification, so the button and the name/icon are already in
    /// step when listeners read the property.
    /// </summary>
    private eTipoSelecao TipoRelatorioAtual
    {
        get => _tipoRelatorioAtual;
        set
        {
            if (_tipoRelatorioAtual == value) return;
            _tipoRelatorioAtual = value;
            OnTipoRelatorioAtualChanged();
            OnPropertyChanged(nameof(TipoRelatorioAtual));
        }
    }

    public void OnTipoRelatorioAtualChanged()
    {
        // Writes to the button only when the values differ, so a change that came from the button
        // itself is not written back to it.
        if (BotaoSelecaoExibir.TipoSelecao != TipoRelatorioAtual)
            BotaoSelecaoExibir.TipoSelecao = TipoRelatorioAtual;

        AtualizaNomeRelatorioSelecionado();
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

    private bool _botaoPesquisarVisivel;
    public bool BotaoPesquisarVisivel
    {
        get => _botaoPesquisarVisivel;
        set
        {
            if (_botaoPesquisarVisivel == value) return;
            _botaoPesquisarVisivel = value;
            OnPropertyChanged(nameof(BotaoPesquisarVisivel));
        }
    }

    private string? _nomeRelatorioSelecionado;
    public string? NomeRelatorioSelecionado
    {
        get => _nomeRelatorioSelecionado;
        set
        {
            if (StringComparer.Ordinal.Equals(_nomeRelatorioSelecionado, value)) return;
            _nomeRelatorioSelecionado = value;
            OnPropertyChanged(nameof(NomeRelatorioSelecionado));
        }
    }

    private ImageSource? _iconeRelatorioSelecionado;
    public ImageSource? IconeRelatorioSelecionado
    {
        get => _iconeRelatorioSelecionado;
        set
        {
            if (Equals(_iconeRelatorioSelecionado, value)) return;
            _iconeRelatorioSelecionado = value;
            OnPropertyChanged(nameof(IconeRelatorioSelecionado));
        }
    }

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

    private bool _exibePercentuais;
    public bool ExibePercentuais
    {
        get => _exibePercentuais;
        set
        {
            if (_exibePercentuais == value) return;
            _exibePercentuais = value;
            OnExibePercentuaisChanged();
            OnPropertyChanged(nameof(ExibePercentuais));
        }
    }

    /// <summary>
    /// True from construction until UserControl_Loaded has built the first report; while true, the
    /// percentage toggle is not saved and selection changes are ignored.
    /// </summary>
    private bool _iniciando = true;

    public void OnExibePercentuaisChanged()
    {
        // During CarregaConfiguracoes no report exists yet, so this returns; IniciaRelatorioAsync
        // later copies ExibePercentuais onto the new report. The preference write below is skipped
        // in that case too.
        if (Relatorio is null) return;

        Relatorio.ExibeColunasPercentual = ExibePercentuais;

        if (!_iniciando)
            Preferencias.GetPreferencias().Desempenho_RelatorioDeVendas_ExibePercentuais = ExibePercentuais;
    }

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
    /// True when there is no database or it has at least one sale; false only for a database with
    /// no sales, e.g. an empty Vendas gives false.
    /// </summary>
    public bool PossuiResultado => VirtualDatabase is null || VirtualDatabase.Vendas.Any();

    private double _larguraMinimaTelaGrande = 800;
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

    public RelatorioVendas(Database database, bool permiteExportar) : this(database, permiteExportar, null) { }
    /// <summary>
    /// InitializeComponent must come first so named elements exist. The settings are kept for
    /// CarregaTipo on load, and permiteExportar becomes PermiteCompartilhar, which is passed to
    /// every report built.
    /// </summary>
    public RelatorioVendas(Database database, bool permiteExportar, IConfiguracoesModulo? configuracoesModulo)
    {
        InitializeComponent();
        VirtualDatabase = database;

        _configuracoesModulo = configuracoesModulo;

        PermiteCompartilhar = permiteExportar;
    }

    private void Visualizacao_FiltrosSelecionadosAlterados(object sender, FiltrosSelecionadosRelatorioEventArgs e)
    {
        FiltrosRapidosAlterados?.Invoke(sender, e);
    }

    private void Busca_BuscaAtualizada(object sender, EventArgs e)
    {
        try
        {
            if (Relatorio is null)
                return;

            // Passes the search text to the current report; if it throws, the user sees an error
            // box and the exception is logged.
            Relatorio.Busca(Busca.Valor);
        }
        catch (Exception ex)
        {
            MessageBox.Show("Desculpe, não foi possível completar sua busca.", "Erro ao buscar", MessageBoxButton.OK, MessageBoxImage.Error);
            Serilog.Log.Error(ex, "[Relatório de Vendas]: Erro ao buscar");
        }
    }

    private async void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
        Serilog.Log.Information("[Relatório de vendas]: Iniciando...");

        try
        {
            // Must come before the type is chosen, because CarregaTipo fills _tipoInicial, which
            // GetTipoPesquisaPadrao reads.
            CarregaConfiguracoes();
            // If the chosen type equals the field's current value the setter returns early and
            // skips OnTipoRelatorioAtualChanged, so the explicit AtualizaNomeRelatorioSelecionado
            // below still fills in the name and icon.
            TipoRelatorioAtual = GetTipoPesquisaPadrao();

            await IniciaRelatorioAsync();

            AtualizaNomeRelatorioSelecionado();

            // Cleared only after the report is built, so selection changes and preference saves
            // work from here on.
            _iniciando = false;

            Serilog.Log.Information("[Relatório de vendas]: Carregado com sucesso");
        }
        catch (Exception ex)
        {
            Serilog.Log.Error(ex, "[Relatório de vendas]: Erro");
            // Load failures are logged and sent to telemetry but not shown to the user.
            TelemetriaStorage.RegistrarErro("Erro ao carregar módulo " + Nome);
        }
        finally
        {
            Serilog.Log.Information("[Relatório de vendas]: Finalizado");
        }
    }

    private void CarregaConfiguracoes()
    {
        CarregaTipo();

        // Set while _iniciando is true, so reading the preference does not write it straight back.
        ExibePercentuais = Preferencias.GetPreferencias().Desempenho_RelatorioDeVendas_ExibePercentuais;
        PainelVisivel = Preferencias.GetPreferencias().Desempenho_RelatorioDeVendas_ExibePainelDetalhes;
    }

    private void CarregaTipo()
    {
        if (_configuracoesModulo is null) return;
        if (_configuracoesModulo is not ConfiguracoesRelatorioVendas c) return;

        _tipoInicial = c.TipoRelatorio;
    }

    private void AtualizaNomeRelatorioSelecionado()
    {
        // Uses the null-forgiving operator, so it assumes the database was set by the constructor.
        var elemento = ElementoFactory.GetElemento(TipoRelatorioAtual, VirtualDatabase!);
        NomeRelatorioSelecionado = elemento.NomePlural;
        IconeRelatorioSelecionado = elemento.Icone;
    }

    /// <summary>
    /// Priority: the type from the module settings first, then the last type saved in preferences.
    /// </summary>
    private eTipoSelecao GetTipoPesquisaPadrao()
    {
        if (_tipoInicial is not null)
            return _tipoInicial.Value;

        return Preferencias.GetPreferencias().Desempenho_RelatorioDeVendas_TipoPesquisa;
    }

    /// <summary>
    /// Has no await inside, so it runs to the end synchronously. Each call builds a new report,
    /// attaches handlers to it and rebinds PainelCheck.
    /// </summary>
    private async Task IniciaRelatorioAsync()
    {
        Busca.Limpar();
        Relatorio = TipoRelatorioVendasServices.GetRelatorioFromTipoRelatorio(TipoRelatorioAtual, VirtualDatabase!, PermiteCompartilhar);
        // Copies the current percentage choice, since the report is built after
        // CarregaConfiguracoes set ExibePercentuais.
        Relatorio.ExibeColunasPercentual = ExibePercentuais;
        GridModulo.Content = Relatorio;
        BuscaVisivel = false;
        BotaoPesquisarVisivel = Relatorio.PermiteBusca;
        PossuiPainel = Relatorio.PossuiPainel;

        Relatorio.FiltrosSelecionadosAlterados += Visualizacao_FiltrosSelecionadosAlterados;
        Relatorio.DataSelecionada += _relatorio_DataSelecionada;
        // When the report reloads its data, the search box is cleared so the old text does not
        // stay shown.
        Relatorio.DadosAtualizados += (_, _) => Busca.Limpar();
        Relatorio.AdicionarAba += (se, ev) => AdicionarAba?.Invoke(se, ev);

        // Two-way binding with PropertyChanged updates keeps PainelCheck and the report's
        // PainelVisivel in step whichever side changes; SetBinding replaces the binding made for
        // the previous report.
        var bind = new Binding(nameof(IRelatorioVendas.PainelVisivel))
        {
            Source = Relatorio,
            Mode = BindingMode.TwoWay,
            UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        };

        BindingOperations.SetBinding(PainelCheck, SimpleCheck.IsCheckedProperty, bind);

        TelemetriaStorage.RegistrarEvento(Relatorio.Nome);
    }

    /// <summary>
    /// Refreshes the existing report in place instead of building a new one; errors are logged and
    /// sent to telemetry, not shown.
    /// </summary>
    public async Task Atualiza()
    {
        try
        {
            Busca.Limpar();

            BuscaVisivel = false;

            if (Relatorio is not null)
            {
                BotaoPesquisarVisivel = Relatorio.PermiteBusca;
                await Relatorio.AtualizaAsync();
            }
        }
        catch (Exception ex)
        {
            Serilog.Log.Error(ex, "Erro ao carregar módulo {Titulo}", Nome);
            TelemetriaStorage.RegistrarErro("Erro ao carregar módulo " + Nome);
        }
    }

    private void _relatorio_DataSelecionada(object? sender, DataSelecionadaRelatorioEventArgs e)
    {
        // Forwards with this control as sender rather than the report.
        DataSelecionada!.Invoke(this, e);
    }

    private async void BotaoSelecaoExibir_SelecaoAlterada(object? sender, EventArgs e)
    {
        try
        {
            // Ignored during startup, because UserControl_Loaded sets the type and builds the
            // first report itself.
            if (_iniciando) return;

            // Order: set the type (which syncs the name/icon), build the new report, clear the
            // host's quick filters with null, clear the search, then save the type as the new
            // default.
            TipoRelatorioAtual = BotaoSelecaoExibir.TipoSelecao;
            await IniciaRelatorioAsync();
            // A null argument tells the host that no quick filters are selected for the new
            // report.
            FiltrosRapidosAlterados?.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(null));
            Busca.Limpar();
            Preferencias.GetPreferencias().Desempenho_RelatorioDeVendas_TipoPesquisa = TipoRelatorioAtual;
        }
        catch (Exception ex)
        {
            // Unlike startup errors, a failed switch is shown to the user as well as logged.
            MessageBox.Show("Desculpe, não foi possível carregar esse relatório.", "Erro ao carregar relatório", MessageBoxButton.OK, MessageBoxImage.Error);
            Serilog.Log.Error(ex, "Erro ao carregar módulo {Titulo}", Nome);
            TelemetriaStorage.RegistrarErro("Erro ao carregar módulo " + Nome);
        }
    }

    public void Dispose() { }

    private void Busca_BuscaFechada(object sender, EventArgs e)
    {
        BuscaVisivel = false;
    }

    private async Task SaveExcel(string caminho)
    {
        // Does nothing when no report has been built yet.
        if (Relatorio is null)
            return;

        await Relatorio.SaveExcelFile(caminho);
    }

    private void Copiar()
    {
        if (Relatorio is null)
            return;

        Relatorio.CopiarConteudoParaAreaDeTransferencia();
    }

    /// <summary>
    /// Raises PropertyChanged for the named property; the setters above call it only when the value
    /// actually changes.
    /// </summary>
    protected void OnPropertyChanged(string propertyName)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
}
