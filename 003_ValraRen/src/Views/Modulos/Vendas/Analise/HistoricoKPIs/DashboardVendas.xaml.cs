/*
 * Hosts a sales dashboard in a WPF user control. The constructor builds a DashboardVendasViewModel
 * over the shared Database and four result grids and makes it the DataContext. Loading registers
 * the chart mapping, applies the configured dashboard type, then awaits the view model's load.
 * Most buttons build a PaginaView from a module type, module settings, a copy of the database's
 * current filters and a period, and raise AdicionarAba so the host opens it in a new tab. Export
 * picks the grid and rows for the current history period and writes them to a temporary xlsx
 * opened by the shell.
 */
using LiveCharts;
using LiveCharts.Configurations;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas;
using ValraRen.Views.Modulos.Desempenho.Ranking;
using ValraRen.Views.Modulos.Historico.EvolucaoVendas;
using ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs.TipoHistorico;
using ValraRen.Views.Pagina;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Views.Controls.PopupCompartilhamento;

namespace ValraRen.Views.Modulos.Vendas.Analise.HistoricoKPIs;

/// <summary>
/// Interação lógica para DashboardVendas.xaml
/// </summary>
public partial class DashboardVendas : UserControl, INotifyPropertyChanged, IModulo, IDisposable
{
    /// <summary>
    /// Source of the filters, periods and sales read by the tab-opening handlers and by
    /// PossuiResultado.
    /// </summary>
    private readonly Database _virtualDatabase;
    private readonly ConfiguracoesDashboardVendas _configuracoes;
    /// <summary>
    /// Captured from SessionSettings once, at construction; only PermiteExportar is read, and a
    /// null user means export is not permitted.
    /// </summary>
    private readonly VirtualDatabase.Model.Usuario? _usuario;

    public event EventHandler<NavegarModuloEventArgs>? NavegarParaModulo;
    public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosRapidosAlterados;
    public event EventHandler<DataSelecionadaRelatorioEventArgs>? DataSelecionada;
    public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;
    public event PropertyChangedEventHandler? PropertyChanged;

    private DashboardVendasViewModel? _vm;

    public DashboardVendasViewModel? VM
    {
        get => _vm;
        set
        {
            if (Equals(_vm, value))
                return;

            _vm = value;
            OnPropertyChanged();
        }
    }

    public string Nome { get; } = "Valores e KPIs";
    public eModulo TipoModulo { get; } = eModulo.DashboardVendas;
    /// <summary>
    /// Resolved with FindResource on every read, so the resource key must be reachable from this
    /// control or WPF throws.
    /// </summary>
    public ImageSource Icone => (ImageSource)FindResource("IconeHistoricoEKPIs");
    public bool PermiteFiltros { get; } = true;

    private bool _telaCheia;
    /// <summary>
    /// The new value is pushed into the view model before PropertyChanged is raised, so bindings on
    /// either object see the same state.
    /// </summary>
    public bool TelaCheia
    {
        get => _telaCheia;
        set
        {
            if (_telaCheia == value)
                return;

            _telaCheia = value;
            OnTelaCheiaChanged();
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Copies the value only when called, so a VM assigned later keeps its own TelaCheia until this
    /// property changes again.
    /// </summary>
    public void OnTelaCheiaChanged()
    {
        if (VM != null)
        {
            VM.TelaCheia = TelaCheia;
        }
    }
    /// <summary>
    /// Completes immediately with null: this module offers no share menu.
    /// </summary>
    public Task<ContextMenu?> GetMenuCompartilhar() => Task.FromResult<ContextMenu?>(null);

    private bool _estaProcessando;
    public bool EstaProcessando
    {
        get => _estaProcessando;
        set
        {
            if (_estaProcessando == value)
                return;

            _estaProcessando = value;
            OnPropertyChanged();
        }
    }

    public bool PermiteData { get; } = true;

    private bool _telaGrande;
    public bool TelaGrande
    {
        get => _telaGrande;
        set
        {
            if (_telaGrande == value)
                return;

            _telaGrande = value;
            OnPropertyChanged();
        }
    }

    private double _larguraMinTelaGrande = 800;
    /// <summary>
    /// Computed on each read with no change notification; a null database counts as having results.
    /// </summary>
    public bool PossuiResultado => _virtualDatabase == null || _virtualDatabase.Vendas.Any();

    public double LarguraMinimaTelaGrande
    {
        get => _larguraMinTelaGrande;
        set
        {
            if (_larguraMinTelaGrande == value)
                return;

            _larguraMinTelaGrande = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// The cast throws if the settings are of another type, while null passes and is handled in
    /// SetaMenuPadrao. InitializeComponent must run first because the view model receives grids
    /// that it creates.
    /// </summary>
    public DashboardVendas(Database database, IConfiguracoesModulo configuracoes)
    {
        _virtualDatabase = database;
        _configuracoes = (ConfiguracoesDashboardVendas)configuracoes;
        _usuario = SessionSettings.Usuario;
        InitializeComponent();

        VM = new DashboardVendasViewModel(_virtualDatabase, _usuario?.PermiteExportar ?? false,
            DatagridMaioresVendas, DataGridRankingClientes, DataGridMaioresProdutos, DataGridMaioresRepresentantes);
        // Bindings in the XAML resolve against the view model, not against this control's own
        // properties.
        DataContext = VM;
    }

    protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }

    /// <summary>
    /// Runs its steps in order: chart mapping, dashboard type, then the awaited data load. Logging
    /// and telemetry of success only happen if the load finishes; cancellation and other errors are
    /// logged and not rethrown.
    /// </summary>
    private async void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
        try
        {
            ConfiguraGrafico();

            SetaMenuPadrao();

            await VM.LoadDataAsync();

            Serilog.Log.Information(Nome);
            TelemetriaStorage.RegistrarEvento("Dashboard de vendas");
        }
        catch (OperationCanceledException)
        {
            Serilog.Log.Information("Carregamento cancelado pelo usuário");
        }
        catch (Exception ex)
        {
            Serilog.Log.Error(ex, "Erro ao carregar módulo {Titulo}", Nome);
            TelemetriaStorage.RegistrarErro(ex.Message);
        }
    }

    private void SetaMenuPadrao()
    {
        if (_configuracoes != null)
        {
            VM.TipoDashboard = _configuracoes.TipoDashboard;
        }
    }

    /// <summary>
    /// Registers a global LiveCharts mapping for ValorGraficoHistorico: X is the point's position
    /// in its series and Y its Valor, so values 10 and 25 plot as (0,10) and (1,25).
    /// </summary>
    private void ConfiguraGrafico()
    {
        Charting.For<ValorGraficoHistorico>(Mappers.Xy<ValorGraficoHistorico>()
            .X((value, index) => index)
            .Y(value => value.Valor),
            SeriesOrientation.All);
    }

    /// <summary>
    /// Does nothing when no view model exists; otherwise the refresh is delegated and awaited.
    /// </summary>
    public async Task Atualiza()
    {
        if (VM == null)
        {
            return;
        }

        await VM.AtualizaDashboard();
    }

    /// <summary>
    /// Stores the dashboard type in the user's preferences so it survives after the control leaves
    /// the visual tree, then updates the most-used list.
    /// </summary>
    private void UserControl_Unloaded(object sender, RoutedEventArgs e)
    {
        if (VM == null)
        {
            return;
        }

        var preferencias = Preferencias.GetPreferencias();
        preferencias.Desempenho_HistoricoEKPIs_TipoGrafico = VM.TipoDashboard;
        preferencias.Salvar();

        VM.AtualizaMaisUsados();
    }

    private async void BotaoExportarHistoricoExcel_Click(object sender, RoutedEventArgs e)
    {
        // Each history period has its own grid; an unmapped period throws instead of exporting the
        // wrong table.
        DataGrid ObtemDataGridAtual()
        {
            return VM.TipoGraficoHistorico switch
            {
                eTipoPeriodo.Diario => TabelaEvolucaoDiaria,
                eTipoPeriodo.Mensal => TabelaEvolucaoMensal,
                eTipoPeriodo.Bimestral => TabelaEvolucaoBimestral,
                eTipoPeriodo.Trimestral => TabelaEvolucaoTrimestral,
                eTipoPeriodo.Semestral => TabelaEvolucaoSemestral,
                eTipoPeriodo.Anual => TabelaEvolucaoAnual,
                _ => throw new Exception("Tipo de gráfico desconhecido."),
            };
        }

        // The row source must match the grid chosen above, so both switches use the same period
        // value and order.
        IEnumerable<TabelaEvolucao> ObtemFonteDeDadosAtual()
        {
            IEnumerable<PeriodoEvolucao> fonte = VM.TipoGraficoHistorico switch
            {
                eTipoPeriodo.Diario => VM.TabelaEvolucaoDiaria,
                eTipoPeriodo.Mensal => VM.TabelaEvolucaoMensal,
                eTipoPeriodo.Bimestral => VM.TabelaEvolucaoBimestral,
                eTipoPeriodo.Trimestral => VM.TabelaEvolucaoTrimestral,
                eTipoPeriodo.Semestral => VM.TabelaEvolucaoSemestral,
                eTipoPeriodo.Anual => VM.TabelaEvolucaoAnual,
                _ => throw new Exception("Tipo de gráfico desconhecido."),
            };

            return fonte;
        }

        var dataGridAtual = ObtemDataGridAtual();
        if (dataGridAtual == null)
        {
            return;
        }

        var fonteDeDadosAtual = ObtemFonteDeDadosAtual();

        // The sequence is enumerated on a worker thread to keep the UI responsive; the result is a
        // List of TabelaEvolucao, which fixes T in AbrirExcel.
        var dataSource = await Task.Run(() => fonteDeDadosAtual.ToList());
        // The returned task is not awaited, so the handler returns before the file is written and
        // opened.
        _ = AbrirExcel(dataGridAtual, dataSource);
    }

    /// <summary>
    /// Builds a table from the grid and rows, saves it and opens it with the shell; both arguments
    /// are required and null throws ArgumentException.
    /// </summary>
    private async Task AbrirExcel<T>(DataGrid dataGrid, List<T> fonteDeDados)
    {
        if (dataGrid == null)
        {
            throw new ArgumentException("Datagrid obrigatório", nameof(dataGrid));
        }

        if (fonteDeDados == null)
        {
            throw new ArgumentException("Fonte de dados obrigatória", nameof(fonteDeDados));
        }

        // Appends .xlsx to the temp path, e.g. tmp1A2B.tmp becomes tmp1A2B.tmp.xlsx, a different
        // file from the one GetTempFileName created.
        var nomeArquivo = Path.GetTempFileName() + ".xlsx";

        using var dataTable = dataGrid.ToDataTable(fonteDeDados);

        await ExcelHelpers.SaveExcelFileAsync(dataTable, nomeArquivo);

        // UseShellExecute lets the operating system open the file with its associated application
        // instead of trying to run it as a program.
        Process.Start(new ProcessStartInfo(nomeArquivo)
        {
            UseShellExecute = true
        });
    }

    private void BotaoRankingClientes_Click(object sender, RoutedEventArgs e)
    {
        AbrirRankingEmNovaAba(eTipoSelecao.Cliente);
    }

    private void BotaoTodosClientes_Click(object sender, RoutedEventArgs e)
    {
        AbrirRelatorioEmNovaAba(eTipoSelecao.Cliente);
    }

    private void BotaoRankingProdutos_Click(object sender, RoutedEventArgs e)
    {
        AbrirRankingEmNovaAba(eTipoSelecao.Produto);
    }

    private void BotaoTodosProdutos_Click(object sender, RoutedEventArgs e)
    {
        AbrirRelatorioEmNovaAba(eTipoSelecao.Produto);
    }

    private void BotaoRankingRepresentantes_Click(object sender, RoutedEventArgs e)
    {
        AbrirRankingEmNovaAba(eTipoSelecao.Representante);
    }

    private void BotaoTodosRepresentantes_Click(object sender, RoutedEventArgs e)
    {
        AbrirRelatorioEmNovaAba(eTipoSelecao.Representante);
    }

    /// <summary>
    /// Filters are copied into a new list, so later changes to the database's collection do not
    /// reach the page; the period is the currently selected one.
    /// </summary>
    private void AbrirRelatorioEmNovaAba(eTipoSelecao tipoRelatorio)
    {
        var configuracoes = new ConfiguracoesRelatorioVendas(tipoRelatorio);
        var filtros = _virtualDatabase.Filtros.ToList();
        var periodo = _virtualDatabase.GetPeriodoSelecionado();
        var pagina = new PaginaView(eModulo.RelatorioVendas, configuracoes, filtros, periodo);

        AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(pagina));
    }

    /// <summary>
    /// The ranking combines the requested selection with the type of the element chosen in the view
    /// model.
    /// </summary>
    private void AbrirRankingEmNovaAba(eTipoSelecao tipoRelatorio)
    {
        var configuracoes = new ConfiguracoesModuloRanking(tipoRelatorio, VM.ElementoSelecionado.TipoElemento);
        var filtros = _virtualDatabase.Filtros.ToList();
        var periodo = _virtualDatabase.GetPeriodoSelecionado();
        var pagina = new PaginaView(eModulo.Ranking, configuracoes, filtros, periodo);

        AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(pagina));
    }

    public void Dispose()
    {
    }

    /// <summary>
    /// Strictly wider than 1000 pixels counts as large: 1200 gives true, 1000 gives false.
    /// TelaGrande and LarguraMinimaTelaGrande are not touched here.
    /// </summary>
    private void GridResultados_SizeChanged(object sender, SizeChangedEventArgs e)
    {
        VM.TelaEstaGrande = e.NewSize.Width > 1000;
    }

    /// <summary>
    /// Items that are not ItemMenu keep the default Accepted value. A menu item is shown when the
    /// search is blank or the item is searchable, and BuscaHelper also finds its name visible;
    /// blank is tested on trimmed text while BuscaHelper gets the raw text.
    /// </summary>
    private void CollectionViewSource_Filter(object sender, FilterEventArgs e)
    {
        if (e.Item is not ItemMenu vmItem)
            return;

        e.Accepted = (string.IsNullOrWhiteSpace(Busca.Texto.Text.Trim()) || vmItem.Pesquisavel)
                     && new BuscaHelper(Busca.Texto.Text).EhVisivel(vmItem.Nome);
    }

    private void BuscaBox_BuscaAtualizada(object sender, EventArgs e)
    {
        // Refresh re-runs the filter above over every item; it only works when the menu's source
        // is a ListCollectionView.
        if (Menu.ItemsSource is not ListCollectionView view)
            return;

        view.Refresh();
    }

    /// <summary>
    /// Opens the sales evolution module at the granularity shown in the history chart, grouped by
    /// the selected element's type.
    /// </summary>
    private void BotaoAbrirEvolucao_Click(object sender, RoutedEventArgs e)
    {
        if (VM == null)
        {
            return;
        }

        var tipoRelatorio = GetTipoPeriodo(VM.TipoGraficoHistorico);

        var configuracoes = new ConfiguracoesEvolucaoVendas(
            tipoRelatorio,
            VM.ElementoSelecionado.TipoElemento);

        var filtros = _virtualDatabase.Filtros.ToList();
        var periodo = _virtualDatabase.GetPeriodoSelecionado();
        var pagina = new PaginaView(eModulo.EvolucaoDeVendas, configuracoes, filtros, periodo);

        AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(pagina));
    }

    /// <summary>
    /// Converts a chart period to the matching selection type, e.g. Bimestral to Bimestre; any
    /// other value throws.
    /// </summary>
    private eTipoSelecao GetTipoPeriodo(eTipoPeriodo tipoPeriodo)
    {
        return tipoPeriodo switch
        {
            eTipoPeriodo.Diario => eTipoSelecao.Dia,
            eTipoPeriodo.Mensal => eTipoSelecao.Mes,
            eTipoPeriodo.Bimestral => eTipoSelecao.Bimestre,
            eTipoPeriodo.Trimestral => eTipoSelecao.Trimestre,
            eTipoPeriodo.Semestral => eTipoSelecao.Semestre,
            eTipoPeriodo.Anual => eTipoSelecao.Ano,
            _ => throw new Exception("Tipo de período não encontrado"),
        };
    }

    /// <summary>
    /// Elements that do not allow data filtering open nothing.
    /// </summary>
    private void BotaoListagem_Click(object sender, RoutedEventArgs e)
    {
        if (!VM.ElementoSelecionado.PermiteFiltroDados)
        {
            return;
        }

        AbrirRelatorioEmNovaAba(VM.ElementoSelecionado.TipoElemento);
    }

    /// <summary>
    /// Opens a ranking of the selected element type ordered by value.
    /// </summary>
    private void BotaoRankingMaioresVendas_Click(object sender, RoutedEventArgs e)
    {
        var tipoRelatorio = VM.ElementoSelecionado.TipoElemento;

        var configuracoes = new ConfiguracoesModuloRanking(tipoRelatorio, eTipoSelecao.Valor);
        var filtros = _virtualDatabase.Filtros.ToList();
        var periodo = _virtualDatabase.GetPeriodoSelecionado();
        var pagina = new PaginaView(eModulo.Ranking, configuracoes, filtros, periodo);

        AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(pagina));
    }

    private void BotaoListagemMaioresVendas_Click(object sender, RoutedEventArgs e)
    {
        var tipoRelatorio = VM.ElementoSelecionado.TipoElemento;
        AbrirRelatorioEmNovaAba(tipoRelatorio);
    }

    /// <summary>
    /// Elements without a database type open nothing. The report gets the database's permitted
    /// period rather than the selected period used by the other handlers.
    /// </summary>
    private void TotaisControl_ValorTotalClicado(object sender, System.EventArgs e)
    {
        eTipo? tipoBanco = VM.ElementoSelecionado.TipoBanco;

        if (!tipoBanco.HasValue)
        {
            return;
        }

        // Turns the column type into the selection type that ConfiguracoesRelatorioVendas expects.
        var tipoRelatorio = SelecaoHelpers.GetTipoRelatorioFromTipoColuna(tipoBanco.GetValueOrDefault());

        var configuracoes = new ConfiguracoesRelatorioVendas(tipoRelatorio);
        var filtros = _virtualDatabase.Filtros.ToList();
        var periodo = _virtualDatabase.PeriodoPermitido;
        var pagina = new PaginaView(eModulo.RelatorioVendas, configuracoes, filtros, periodo);

        AdicionarAba.Invoke(this, new AdicionarAbaEventArgs(pagina));
    }
}
