/*
 * View model for a weekly sales summary screen. It holds the selected week, the week it is
 * compared against, the week's results (totals, evolution, customer, city, state and
 * representative counts, indicators, largest orders) and the chart series and axes. Most
 * properties raise PropertyChanged only when the stored value changes. Computed properties are
 * refreshed by notifications raised from the setters of the values they read. Changing Semana or
 * TipoComparacaoSemana recomputes SemanaAnterior through AtualizaSemanaAnterior and reloads
 * through LoadSemanaAsync, but only once TelaCarregada is true, and week navigation is bounded by
 * the virtual database's PeriodoPermitido.
 */
using LiveChartsCore;
using LiveChartsCore.Defaults;
using LiveChartsCore.Kernel;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Painting;
using ValraRen.Services;
using ValraRen.Views.Modulos.Acompanhamento.Controls.MapaVendas;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using Cyreren.Services;
using SkiaSharp;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using Operador = Cyreren.Helpers.Operador;

namespace ValraRen.Views.Modulos.Acompanhamento.Semana;

public partial class ResumoSemanaVM : INotifyPropertyChanged
{
    /// <summary>
    /// Supplies PeriodoPermitido, whose Inicial and Final bound week navigation and feed
    /// DiasSemImportacao and AlertaVendasDiaAtrasado. It is also exposed as is through
    /// VirtualDatabase.
    /// </summary>
    private readonly VirtualDatabase.DataModel.Database _virtualDatabase;
    private List<Venda>? _vendasDaSemana;
    private IEnumerable<ItemRanking>? _itensRanking;

    public Database VirtualDatabase => _virtualDatabase;

    private bool _valorVisivel;
    public bool ValorVisivel
    {
        get => _valorVisivel;
        private set
        {
            if (_valorVisivel == value)
                return;

            _valorVisivel = value;
            OnPropertyChanged();
        }
    }

    private Periodo? _semana;
    public Periodo? Semana
    {
        get => _semana;
        set
        {
            // The guard uses Equals rather than ==, so the period type's own equality decides
            // whether a new Periodo counts as a change.
            if (Equals(_semana, value))
                return;

            _semana = value;
            // Each of these computed properties reads Semana, so bindings must be told to re-read
            // them. SeriesVendasSemana rebuilds its series on every read, so this notification is
            // what redraws the weekly chart.
            OnPropertyChanged(nameof(DescricaoSemana));
            OnPropertyChanged(nameof(DescricaoDiasSemana));
            OnPropertyChanged(nameof(DescricaoDiasSemanaSimplificado));
            OnPropertyChanged(nameof(PossuiSemanaAnterior));
            OnPropertyChanged(nameof(PossuiProximaSemana));
            OnPropertyChanged(nameof(SeriesVendasSemana));
            OnPropertyChanged(nameof(IrParaDataAnterior));
            OnPropertyChanged(nameof(IrParaProximaData));
            // OnSemanaChanged is async void and runs synchronously up to its first await. When the
            // screen is loaded, SemanaAnterior is therefore already updated before Semana's own
            // notification below is raised.
            OnSemanaChanged();
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Returns without loading while TelaCarregada is false, so assigning a week during setup
    /// triggers no query. AtualizaSemanaAnterior must run before LoadSemanaAsync because the load
    /// receives SemanaAnterior; the ! asserts that the update left it non-null.
    /// </summary>
    public async void OnSemanaChanged()
    {
        if (!TelaCarregada)
            return;

        if (Semana == null)
            return;

        AtualizaSemanaAnterior();
        await LoadSemanaAsync(Semana, SemanaAnterior!);
    }

    private Periodo? _semanaAnterior;
    public Periodo? SemanaAnterior
    {
        get => _semanaAnterior;
        private set
        {
            // DescricaoSemanaAnterior formats this period through GetDescricao, so it is raised
            // alongside the property itself.
            if (Equals(_semanaAnterior, value))
                return;

            _semanaAnterior = value;
            OnPropertyChanged(nameof(DescricaoSemanaAnterior));
            OnPropertyChanged(nameof(SemanaAnterior));
        }
    }

    public string? DescricaoSemana => GetDescricaoSemana(Semana);

    public string DescricaoDiasSemana => GetDescricao(Semana);

    public string DescricaoDiasSemanaSimplificado => GetDescricaoDiasSemanaSimplificado(Semana);

    private bool _carregando;

    public bool Carregando
    {
        get => _carregando;
        private set
        {
            if (_carregando == value)
                return;

            _carregando = value;
            OnPropertyChanged();
        }
    }

    public string DescricaoSemanaAnterior => GetDescricao(SemanaAnterior);

    /// <summary>
    /// Both day bounds come straight from PeriodoPermitido and are read anew on each access.
    /// </summary>
    public DateOnly PrimeiroDiaComVendas => _virtualDatabase.PeriodoPermitido.Inicial;

    public DateOnly UltimoDiaComVendas => _virtualDatabase.PeriodoPermitido.Final;

    /// <summary>
    /// A previous week exists only when the week starts strictly after the first allowed day. With
    /// Inicial on day 5, a week starting on day 5 gives false and one starting on day 12 gives
    /// true. A null Semana gives false.
    /// </summary>
    public bool PossuiSemanaAnterior => Semana != null && Semana.Inicial > PrimeiroDiaComVendas;

    /// <summary>
    /// Mirrors PossuiSemanaAnterior at the other end. A week ending on the last allowed day has no
    /// next week, and a null Semana gives false.
    /// </summary>
    public bool PossuiProximaSemana => Semana != null && Semana.Final < UltimoDiaComVendas;

    private readonly IEnumerable<Cyreren.Helpers.Datas.Semana> _semanas;

    public IEnumerable<Cyreren.Helpers.Datas.Semana> Semanas
    {
        get => _semanas;
        // This is an init accessor, so it runs only during construction or an object initializer.
        // The guard compares by reference.
        init
        {
            if (_semanas == value)
                return;

            _semanas = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// N2 always shows two decimals and uses the current culture's separators. Under pt-BR, 1234.5
    /// becomes "R$ 1.234,50"; under en-US it becomes "R$ 1,234.50". Assigning null removes the
    /// formatter.
    /// </summary>
    private Func<double, string>? _formatDinheiro = valor => $"R$ {valor:N2}";
    private bool _conquistasVisivel;

    public Func<double, string>? FormatDinheiro
    {
        get => _formatDinheiro;
        set
        {
            if (_formatDinheiro == value)
                return;

            _formatDinheiro = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Computed from today's date on every read, so the value changes with the clock even when the
    /// data does not.
    /// </summary>
    public int DiasSemImportacao => DateOnly.FromDateTime(DateTime.Today).Subtract(UltimoDiaComVendas).Days;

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

    private bool _telaCarregada;
    public bool TelaCarregada
    {
        get => _telaCarregada;
        set
        {
            if (_telaCarregada == value)
                return;

            _telaCarregada = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// True when the last allowed day is before yesterday, meaning yesterday's sales are missing.
    /// If today is day 10, a Final of day 8 gives true (8 &lt; 9) and a Final of day 9 gives false.
    /// </summary>
    public bool AlertaVendasDiaAtrasado => _virtualDatabase.PeriodoPermitido.Final < DateOnly.FromDateTime(DateTime.Today).AddDays(-1);

    public bool ConquistasVisivel
    {
        get => _conquistasVisivel;
        set
        {
            if (_conquistasVisivel == value)
                return;

            _conquistasVisivel = value;
            OnPropertyChanged();
        }
    }

    private List<Cliente>? _clientesNovos;

    public List<Cliente>? ClientesNovos
    {
        get => _clientesNovos;
        private set
        {
            // List equality is by reference, so assigning a new list with the same clients still
            // notifies. DescricaoClientesNovos is raised as well because its wording depends on
            // Count.
            if (Equals(_clientesNovos, value))
                return;

            _clientesNovos = value;
            OnPropertyChanged(nameof(DescricaoClientesNovos));
            OnPropertyChanged();
        }
    }

    private List<Cliente>? _clientesRecuperados;

    public List<Cliente>? ClientesRecuperados
    {
        get => _clientesRecuperados;
        private set
        {
            // Same reference rule as ClientesNovos. DescricaoClientesRecuperados is raised because
            // its singular or plural form follows Count.
            if (Equals(_clientesRecuperados, value))
                return;

            _clientesRecuperados = value;
            OnPropertyChanged(nameof(DescricaoClientesRecuperados));
            OnPropertyChanged();
        }
    }

    private List<Cliente>? _clientesInativos;

    public List<Cliente>? ClientesInativos
    {
        get => _clientesInativos;
        private set
        {
            if (Equals(_clientesInativos, value))
                return;

            _clientesInativos = value;
            OnPropertyChanged(nameof(DescricaoClientesInativos));
            OnPropertyChanged();
        }
    }

    private List<Cidade>? _cidadesNovas;

    public List<Cidade>? CidadesNovas
    {
        get => _cidadesNovas;
        private set
        {
            if (Equals(_cidadesNovas, value))
                return;

            _cidadesNovas = value;
            OnPropertyChanged(nameof(DescricaoCidadesNovas));
            OnPropertyChanged();
        }
    }

    private List<Estado>? _estadosNovos;
    public List<Estado>? EstadosNovos
    {
        get => _estadosNovos;
        private set
        {
            if (Equals(_estadosNovos, value))
                return;

            _estadosNovos = value;
            OnPropertyChanged(nameof(DescricaoEstadosNovos));
            OnPropertyChanged();
        }
    }

    private List<Representante>? _representantesNovos;
    public List<Representante>? RepresentantesNovos
    {
        get => _representantesNovos;
        private set
        {
            if (Equals(_representantesNovos, value))
                return;

            _representantesNovos = value;
            OnPropertyChanged(nameof(DescricaoRepresentantesNovos));
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Only a count of exactly 1 gives the singular form. A count of 0, 2 or more, or a null list
    /// (null == 1 is false), gives the plural.
    /// </summary>
    public string? DescricaoClientesNovos => ClientesNovos?.Count == 1 ? "cliente novo" : "clientes novos";
    public string DescricaoClientesRecuperados => ClientesRecuperados?.Count == 1 ? "cliente recuperado" : "clientes recuperados";
    public string DescricaoClientesInativos => ClientesInativos?.Count == 1 ? "cliente perdido" : "clientes perdidos";
    public string DescricaoCidadesNovas => CidadesNovas?.Count == 1 ? "cidade nova" : "cidades novas";
    public string DescricaoEstadosNovos => EstadosNovos?.Count == 1 ? "estado novo" : "estados novos";
    public string DescricaoRepresentantesNovos => RepresentantesNovos?.Count == 1 ? "representante novo" : "representantes novos";

    public ObservableCollection<TipoComparacaoSemanaItem> TiposComparacoes
    {
        get => _tiposComparacoes;
        init
        {
            // Init-only, so the collection instance is fixed after construction; its items can
            // still be added or removed through ObservableCollection.
            if (_tiposComparacoes == value)
                return;

            _tiposComparacoes = value;
            OnPropertyChanged();
        }
    }

    private TipoComparacaoSemanaItem? _tipoComparacaoSemana;
    public TipoComparacaoSemanaItem? TipoComparacaoSemana
    {
        get => _tipoComparacaoSemana;
        set
        {
            // Equals is used so the item type's own equality decides whether a new selection is a
            // change.
            if (Equals(_tipoComparacaoSemana, value))
                return;

            _tipoComparacaoSemana = value;
            // The reload handler runs before this property's own notification, so any recomputed
            // SemanaAnterior is in place by the time listeners see the new comparison type.
            OnTipoComparacaoSemanaChanged();
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Unlike OnSemanaChanged, this handler catches every exception, shows an error dialog and logs
    /// it, so a failed reload leaves the screen open.
    /// </summary>
    public async void OnTipoComparacaoSemanaChanged()
    {
        try
        {
            if (TipoComparacaoSemana == null)
                return;

            // Runs even before the screen has loaded, so SemanaAnterior already matches the
            // selected comparison type when the first load happens.
            AtualizaSemanaAnterior();

            if (SemanaAnterior == null)
                return;

            // The checks before this point return early during setup. As a result, assigning the
            // stored comparison type while building the screen does not write the preference back
            // or start a load.
            if (!TelaCarregada)
                return;

            // Persists the chosen comparison type, so the next summary can start with the same
            // comparison. This happens only for a selection made on a loaded screen with a valid
            // previous period.
            var preferencias = Preferencias.GetPreferencias();
            preferencias.ResumoSemana_TipoComparacao = TipoComparacaoSemana.TipoComparacao;
            preferencias.Salvar();

            if (Semana == null)
                return;

            // Both periods are non-null here, so the load receives a concrete current and
            // comparison week.
            await LoadSemanaAsync(Semana, SemanaAnterior);
        }
        catch (Exception e)
        {
            // The user sees a fixed message, and the exception details go only to the Serilog log
            // under the "[Resumo da semana]" prefix.
            System.Windows.MessageBox.Show("Ocorreu um problema ao carregar o Resumo da Semana. Por favor, tente novamente.",
                "Erro ao abrir",
                System.Windows.MessageBoxButton.OK,
                System.Windows.MessageBoxImage.Error);

            Serilog.Log.Error(e, "[Resumo da semana]: Erro");
        }
    }

    private decimal? _valorTotal;
    public decimal? ValorTotal
    {
        get => _valorTotal;
        private set
        {
            if (_valorTotal == value)
                return;

            _valorTotal = value;
            OnPropertyChanged();
        }
    }

    private float _evolucaoSemana;
    public float EvolucaoSemana
    {
        get => _evolucaoSemana;
        private set
        {
            // This is float equality, so NaN never equals itself: assigning NaN again always
            // raises PropertyChanged.
            if (_evolucaoSemana == value)
                return;

            _evolucaoSemana = value;
            OnPropertyChanged();
        }
    }

    private string? _evolucaoSemanaFormatada;
    public string? EvolucaoSemanaFormatada
    {
        get => _evolucaoSemanaFormatada;
        private set
        {
            if (_evolucaoSemanaFormatada == value)
                return;

            _evolucaoSemanaFormatada = value;
            OnPropertyChanged();
        }
    }

    private decimal? _valorSemanaAnterior;
    public decimal? ValorSemanaAnterior
    {
        get => _valorSemanaAnterior;
        private set
        {
            if (_valorSemanaAnterior == value)
                return;

            _valorSemanaAnterior = value;
            OnPropertyChanged();
        }
    }

    private bool _bordaSuperiorVisivel;
    public bool BordaSuperiorVisivel
    {
        get => _bordaSuperiorVisivel;
        set
        {
            if (_bordaSuperiorVisivel == value)
                return;

            _bordaSuperiorVisivel = value;
            OnPropertyChanged();
        }
    }

    private IEnumerable<Indicador>? _principaisIndicadoresDaSemana;
    public IEnumerable<Indicador>? PrincipaisIndicadoresDaSemana
    {
        get => _principaisIndicadoresDaSemana;
        set
        {
            // IEnumerable fields compare by reference, so a lazily evaluated sequence assigned
            // here is enumerated again by each binding that reads it.
            if (_principaisIndicadoresDaSemana == value)
                return;

            _principaisIndicadoresDaSemana = value;
            OnPropertyChanged();
        }
    }

    private IEnumerable<Indicador>? _indicadoresDaSemana;
    public IEnumerable<Indicador>? IndicadoresDaSemana
    {
        get => _indicadoresDaSemana;
        set
        {
            if (_indicadoresDaSemana == value)
                return;

            _indicadoresDaSemana = value;
            OnPropertyChanged();
        }
    }

    private List<PedidoItemRanking>? _maioresPedidos;
    public List<PedidoItemRanking>? MaioresPedidos
    {
        get => _maioresPedidos;
        set
        {
            if (_maioresPedidos == value)
                return;

            _maioresPedidos = value;
            OnPropertyChanged();
        }
    }

    private bool _mapaVisivel;
    public bool MapaVisivel
    {
        get => _mapaVisivel;
        set
        {
            if (_mapaVisivel == value)
                return;

            _mapaVisivel = value;
            OnPropertyChanged();
        }
    }

    private MapaVendasOptions? _mapaVendasOptions;
    public MapaVendasOptions? MapaVendasOptions
    {
        get => _mapaVendasOptions;
        private set
        {
            if (_mapaVendasOptions == value)
                return;

            _mapaVendasOptions = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Has no backing field; GetSeriesVendasSemana builds a new array on every read, and the Semana
    /// setter's notification makes charts request it again.
    /// </summary>
    public ISeries[] SeriesVendasSemana => GetSeriesVendasSemana();

    private readonly List<Axis> _xAxesVendasSemana;

    public List<Axis> XAxesVendasSemana
    {
        get => _xAxesVendasSemana;
        init
        {
            if (_xAxesVendasSemana == value)
                return;

            _xAxesVendasSemana = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// The label paint thickness and the text size both use the same value, 10 divided by 3.
    /// </summary>
    private readonly List<Axis> _yAxesVendasSemana = [
        new()
        {
            Name             = "Métricas",
            LabelsPaint      = new SolidColorPaint(SKColors.Black, Operador.Multiplicar(10)
                               .Dividir(3f)
                               .ToFloat()),
            TextSize         = Operador.Multiplicar(10)
                               .Dividir(3f)
                               .ToFloat(),
            SeparatorsPaint  = new SolidColorPaint(new SKColor(220, 220, 220))
        }
    ];

    /// <summary>
    /// Exposes the single "Métricas" axis defined above. Its separators are painted light gray (RGB
    /// 220, 220, 220).
    /// </summary>
    public List<Axis> YAxesVendasSemana
    {
        get => _yAxesVendasSemana;
        init
        {
            if (_yAxesVendasSemana == value)
                return;

            _yAxesVendasSemana = value;
            OnPropertyChanged();
        }
    }

    private bool _vendasSemanaCarregadas;
    public bool VendasSemanaCarregadas
    {
        get => _vendasSemanaCarregadas;
        set
        {
            if (_vendasSemanaCarregadas == value)
                return;

            _vendasSemanaCarregadas = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Rebuilt by GetSeriesVendasUltimasSemanas on every read, like SeriesVendasSemana.
    /// </summary>
    public ISeries[] SeriesUltimasVendas => GetSeriesVendasUltimasSemanas();

    private List<Axis>? _xUltimasSemanas;
    public List<Axis>? XUltimasSemanas
    {
        get => _xUltimasSemanas;
        set
        {
            if (_xUltimasSemanas == value)
                return;

            _xUltimasSemanas = value;
            OnPropertyChanged();
        }
    }

    private List<Axis>? _yUltimasSemanas;
    public List<Axis>? YUltimasSemanas
    {
        get => _yUltimasSemanas;
        set
        {
            if (_yUltimasSemanas == value)
                return;

            _yUltimasSemanas = value;
            OnPropertyChanged();
        }
    }

    private bool _vendasNosUltimosDiasCarregadas;
    public bool VendasNosUltimosDiasCarregadas
    {
        get => _vendasNosUltimosDiasCarregadas;
        set
        {
            if (_vendasNosUltimosDiasCarregadas == value)
                return;

            _vendasNosUltimosDiasCarregadas = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Both label formatters render the bar value with the "C" format, so the symbol and separators
    /// follow the current culture rather than FormatDinheiro's fixed "R$" prefix.
    /// </summary>
    public ISeries[] SeriesRankingProdutos => ChartServices
    .GetRankingSeries<decimal>("Produto", _seriesRankingProdutos,
        c => c.Coordinate.PrimaryValue.ToString("C"),
        c => c.Coordinate.PrimaryValue.ToString("C"));

    private List<Axis>? _xRankingProdutos;
    public List<Axis>? XRankingProdutos
    {
        get => _xRankingProdutos;
        set
        {
            if (_xRankingProdutos == value)
                return;

            _xRankingProdutos = value;
            OnPropertyChanged();
        }
    }

    private List<Axis>? _yRankingProdutos;
    public List<Axis>? YRankingProdutos
    {
        get => _yRankingProdutos;
        set
        {
            if (_yRankingProdutos == value)
                return;

            _yRankingProdutos = value;
            OnPropertyChanged();
        }
    }

    public ISeries[] SeriesRepresentantesValores => ChartServices
    .GetRankingSeries<decimal>("Representante", _seriesRepresentantesValores,
        c => c.Coordinate.PrimaryValue.ToString("C"),
        c => c.Coordinate.PrimaryValue.ToString("C"));

    /// <summary>
    /// Calls ChartServices.GetRankingXAxis on each read, returning a new axis list whose labels use
    /// currency format.
    /// </summary>
    public List<Axis> XRepresentantesValores => ChartServices.GetRankingXAxis(value => value.ToString("C"));

    private List<Axis>? _yRepresentantesValores;
    public List<Axis>? YRepresentantesValores
    {
        get => _yRepresentantesValores;
        set
        {
            if (_yRepresentantesValores == value)
                return;

            _yRepresentantesValores = value;
            OnPropertyChanged();
        }
    }

    public ISeries[] SeriesRepresentantesAtendimentos => GetSeriesRepresentantesAtendimentos();

    /// <summary>
    /// Attendance counts use "N0", so labels show whole numbers with group separators: 1234 becomes
    /// "1,234" under en-US.
    /// </summary>
    public List<Axis> XRepresentantesAtendimentos => ChartServices.GetRankingXAxis(value => value.ToString("N0"));

    private List<Axis>? _yRepresentantesAtendimentos;
    public List<Axis>? YRepresentantesAtendimentos
    {
        get => _yRepresentantesAtendimentos;
        set
        {
            if (_yRepresentantesAtendimentos == value)
                return;

            _yRepresentantesAtendimentos = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// GetSeriesMaioresClientes produces the series on each read, and XMaioresClientes formats its
    /// axis as currency.
    /// </summary>
    public ISeries[] SeriesMaioresClientes => GetSeriesMaioresClientes();

    public List<Axis> XMaioresClientes => ChartServices.GetRankingXAxis(value => value.ToString("C"));

    private List<Axis>? _yMaioresClientes;
    public List<Axis>? YMaioresClientes
    {
        get => _yMaioresClientes;
        set
        {
            if (_yMaioresClientes == value)
                return;

            _yMaioresClientes = value;
            OnPropertyChanged();
        }
    }

    private IEnumerable<RepresentanteSemAtendimento>? _representantesSemAtendimento;
    public IEnumerable<RepresentanteSemAtendimento>? RepresentantesSemAtendimento
    {
        get => _representantesSemAtendimento;
        set
        {
            if (_representantesSemAtendimento == value)
                return;

            _representantesSemAtendimento = value;
            // PossuiRepresentantesSemAtendimento is derived from this sequence, so it is raised
            // together with it.
            OnPropertyChanged(nameof(PossuiRepresentantesSemAtendimento));
            OnPropertyChanged();
        }
    }

    private DescricaoRepresentantesSemAtendimentoRecord? _descricaoRepresentantesSemAtendimento;
    public DescricaoRepresentantesSemAtendimentoRecord? DescricaoRepresentantesSemAtendimento
    {
        get => _descricaoRepresentantesSemAtendimento;
        set
        {
            if (_descricaoRepresentantesSemAtendimento == value)
                return;

            _descricaoRepresentantesSemAtendimento = value;
            OnPropertyChanged();
        }
    }

    public bool PossuiRepresentantesSemAtendimento => RepresentantesSemAtendimento?.Any() != true;
}
