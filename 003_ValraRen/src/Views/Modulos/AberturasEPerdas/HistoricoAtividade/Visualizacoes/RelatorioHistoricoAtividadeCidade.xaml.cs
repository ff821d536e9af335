/*
 * Shows activity history by city in a data grid. The repository loads items from the virtual
 * database. The grid shows the items the repository marks visible whose type is among the selected
 * activity types, sorted by date and then city. AtualizaAsync is the refresh path used on load and
 * when the selected types change; it cancels any running refresh and waits for it to release the
 * shared cancellation source. Busca refilters without reloading, and each rebuild recomputes the
 * column headers from the current rows. Copy and Excel export do nothing unless exporting was
 * allowed at construction.
 */
using PropertyChanged;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Services.Model;
using Serilog;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;

namespace ValraRen.Views.Modulos.AberturasEPerdas.HistoricoAtividade.Visualizacoes;

[AddINotifyPropertyChangedInterface]
[SuppressPropertyChangedWarnings]
public partial class RelatorioHistoricoAtividadeCidade : UserControl, IRelatorioAtividade
{
    private readonly Database _virtualDatabase;
    private readonly bool _permiteExportar;
    private readonly HistoricoAtividadeCidade _repositorio;
    /// <summary>
    /// Replaced by AtualizaTiposSelecionadosAsync. The row query reads this field each time it is
    /// enumerated, so it always sees the current array.
    /// </summary>
    private eTipoAtividade[] _tiposSelecionados;
    /// <summary>
    /// Non-null only while a refresh runs. AtualizaAsync uses it both to cancel the running refresh
    /// and as the sign that the refresh has finished.
    /// </summary>
    private CancellationTokenSource _cancellationSource;
    private readonly Progress<double> _progresso;
    public string Nome
    {
        get
        {
            return "Histórico de atividade por cidade";
        }
    }
    public eTipo TipoFiltro
    {
        get
        {
            return eTipo.Cidade;
        }
    }
    public bool PermiteBusca
    {
        get
        {
            return true;
        }
    }
    /// <summary>
    /// Starts true so the view shows loading until the first refresh completes.
    /// </summary>
    public bool Carregando
    {
        get;
        set;
    } = true;
    /// <summary>
    /// Holds a deferred LINQ query, not a list. Each enumeration, whether by the grid, the header
    /// counts or the export, runs the filters again over the repository items.
    /// </summary>
    public IOrderedEnumerable<HistoricoAtividadeCidadeItem> Cidades
    {
        get;
        set;
    }
    public ColunaTotal DataHeader
    {
        get;
        set;
    }
    public ColunaTotal CidadeHeader
    {
        get;
        set;
    }
    public ColunaTotal EstadoHeader
    {
        get;
        set;
    }
    public ColunaTotal TipoHeader
    {
        get;
        set;
    }
    public ColunaTotal StatusHeader
    {
        get;
        set;
    }
    public double Progresso
    {
        get;
        set;
    }
    public bool DataGridVisivel
    {
        get;
        set;
    }
    /// <summary>
    /// Counts all repository items, not only visible ones, so a search with no matches still
    /// reports a result.
    /// </summary>
    public bool PossuiResultado
    {
        get
        {
            if (_repositorio != null)
                return _repositorio.Items.Any();

            return true;
        }
    }
    public bool PainelVisivel
    {
        get;
        set;
    } = false;
    public bool PossuiPainel
    {
        get
        {
            return false;
        }
    }
    public bool PermiteVisualizarDetalheCliente
    {
        get
        {
            return false;
        }
    }
    public event EventHandler<FiltrosSelecionadosRelatorioEventArgs> FiltrosSelecionadosAlterados;
    public event EventHandler DadosAtualizados;
    public event EventHandler<DataSelecionadaRelatorioEventArgs> DataSelecionada;
    public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;
    public RelatorioHistoricoAtividadeCidade(Database virtualDatabase, eTipoAtividade[] tiposSelecionados, bool permiteExportar)
    {
        InitializeComponent();

        _virtualDatabase = virtualDatabase;
        _tiposSelecionados = tiposSelecionados;
        _repositorio = new HistoricoAtividadeCidade();

        _progresso = new Progress<double>();
        _progresso.ProgressChanged += _progresso_ProgressChanged;

        _permiteExportar = permiteExportar;
    }

    private void CarregaRelatorio()
    {
        // Assigning null first makes the bound grid drop the old sequence before the new query is
        // set.
        Cidades = null;

        Cidades = _repositorio.Items
                .Where(x => x.Visivel)
                .Where(x => _tiposSelecionados.Contains(x.Tipo))
                .OrderBy(x => x.Data)
                .ThenBy(x => x.Cidade);
    }

    private async void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
        try
        {
            // With copy mode None the grid itself refuses clipboard copying, so users cannot get
            // around the export permission.
            if (!_permiteExportar)
                dataGridCidades.ClipboardCopyMode = DataGridClipboardCopyMode.None;

            await AtualizaAsync();

            // The grid becomes visible only after the first refresh succeeds. If it throws, the
            // grid stays hidden and the error is logged.
            DataGridVisivel = true;

            Log.Information(Nome);
            TelemetriaStorage.RegistrarEvento(Nome);
        }
        catch (Exception ex)
        {
            Log.Error(ex, "Erro ao carregar módulo {Nome}", Nome);
            TelemetriaStorage.RegistrarErro($"Erro ao carregar módulo {Nome}");
        }
    }

    private void _progresso_ProgressChanged(object sender, double e)
    {
        // Progress<T> delivers this callback through the synchronization context it captured when
        // the constructor created it.
        Progresso = e;
    }

    public void Busca(string termo)
    {
        _repositorio.AtualizaVisiveis(termo);

        CarregaRelatorio();
        AtualizaCabecalhos();

        if (!string.IsNullOrWhiteSpace(termo))
        {
            // Selecting every row raises SelectionChanged, which publishes each matched city as a
            // filter.
            dataGridCidades.SelectAll();
        }
    }

    public string GetCSVContent()
    {
        return dataGridCidades.GetCSVFromObject();
    }

    private void dataGridCidades_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        // Rows for the same city become one filter through Distinct, which depends on how Filtro
        // defines equality.
        var selecionados = dataGridCidades.SelectedItems.Cast<HistoricoAtividadeCidadeItem>().Select(item => new Filtro(eTipo.Cidade, item.CidadeID, item.Cidade)).Distinct();
        FiltrosSelecionadosAlterados(this, new FiltrosSelecionadosRelatorioEventArgs(selecionados.ToList()));
    }

    public async Task AtualizaAsync()
    {
        Carregando = true;

        _cancellationSource?.Cancel();

        // Polls until the previous run's finally block clears the source, so two refreshes never
        // overlap on the repository.
        while (_cancellationSource != null)
        {
            await Task.Delay(50);
        }

        _cancellationSource = new CancellationTokenSource();
        var token = _cancellationSource.Token;

        try
        {
            await _repositorio.AtualizaAsync(_virtualDatabase, _progresso, token);
            // Builds the rows and headers off the UI thread. If the token is cancelled before the
            // task starts, Task.Run throws OperationCanceledException, which the catch below
            // swallows.
            await Task.Run(() =>
            {
                CarregaRelatorio();
                AtualizaCabecalhos();
            }, token);

            DadosAtualizados?.Invoke(this, EventArgs.Empty);

            Carregando = false;
        }
        catch (OperationCanceledException)
        {
        }
        finally
        {
            // Clearing the source here is what lets a waiting call continue. A cancelled run skips
            // setting Carregando to false, so Carregando stays true until the newer run ends.
            _cancellationSource = null;
        }
    }

    private void AtualizaCabecalhos()
    {
        DataHeader = new ColunaTotal("Data", _virtualDatabase.GetPeriodoSelecionado().ToString());
        // Counts distinct city IDs and distinct states, not rows. For example, three rows for two
        // cities in one state give "2 cidades" and "1 estado".
        var qtCidades = Cidades.Select(x => x.CidadeID).Distinct().Count();
        var strCidade = qtCidades == 1 ? "cidade" : "cidades";
        CidadeHeader = new ColunaTotal("Cidade", $"{qtCidades.FormatAsNumeric()} {strCidade}");
        var qtEstados = Cidades.Select(x => x.Estado).Distinct().Count();
        var strEstado = qtEstados == 1 ? "estado" : "estados";
        EstadoHeader = new ColunaTotal("Estado", $"{qtEstados.FormatAsNumeric()} {strEstado}");
        TipoHeader = new ColunaTotal("Novo status", "-");
        StatusHeader = new ColunaTotal("Motivo", "-");
    }

    public void CopiarConteudoParaAreaDeTransferencia()
    {
        if (!_permiteExportar)
            return;

        dataGridCidades.Copiar();
    }

    public async Task SaveExcelFile(string caminho)
    {
        if (!_permiteExportar)
            return;

        // ToList takes a snapshot of the current query, so the saved file matches the rows at the
        // moment of export.
        var items = dataGridCidades.ToDataTable(Cidades.ToList());

        await ExcelHelpers.SaveExcelFileAsync(items, caminho);
    }

    public async Task AtualizaTiposSelecionadosAsync(eTipoAtividade[] tiposSelecionados, List<IElementoTipoAtividade> tiposAtividades)
    {
        // Must be assigned before the refresh, because the rows are rebuilt inside AtualizaAsync.
        _tiposSelecionados = tiposSelecionados;

        await AtualizaAsync();
        AtualizaCabecalhos();
    }
}
