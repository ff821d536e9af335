/*
 * Holds the bindable state of a monthly sales summary screen and exposes it to WPF through
 * INotifyPropertyChanged. Each setter returns early when the value is unchanged, so setting the
 * same value raises no notification. Some setters also notify the computed properties derived from
 * them. Setting Mes or TipoComparacaoMes recomputes MesAnterior through AtualizaMesAnterior and
 * reloads the data through LoadMesAsync, but only once TelaCarregada is true. The period bounds
 * used for navigation and staleness warnings come from the database's PeriodoPermitido.
 */
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using LiveChartsCore;
using LiveChartsCore.Defaults;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Painting;
using LiveChartsCore.SkiaSharpView.VisualElements;
using Microsoft.Web.WebView2.Core;
using ValraRen.Controls.Charts.RankingChart;
using ValraRen.Services;
using ValraRen.Views.Modulos.Acompanhamento.Controls.MapaVendas;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using ClosedXML.Excel;
using LiveChartsCore.Measure;
using LiveChartsCore.SkiaSharpView.WPF;
using Serilog;

namespace ValraRen.Views.Modulos.Acompanhamento.Mes;

public partial class ResumoMesVM : INotifyPropertyChanged
{
    /// <summary>
    /// Supplies PeriodoPermitido, whose Inicial and Final bound month navigation and drive the
    /// staleness checks further down.
    /// </summary>
    private readonly Database _virtualDatabase;

    public Database VirtualDatabase => _virtualDatabase;

    private bool _valorVisivel;

    public bool ValorVisivel
    {
        get => _valorVisivel;
        set
        {
            if(_valorVisivel == value) return;

            _valorVisivel = value;
            OnPropertyChanged();
        }
    }

    private Cyreren.Helpers.Datas.Mes? _mes;

    public Cyreren.Helpers.Datas.Mes? Mes
    {
        get => this._mes;
        // Dependent names and navigation members are notified first. OnMesChanged then runs
        // synchronously up to its first await, which recomputes MesAnterior and starts the load.
        // The notification for Mes itself is raised last.
        set
        {
            if (Equals(this._mes, value)) return;

            this._mes = value;
            OnPropertyChanged(nameof(this.NomeMes));
            OnPropertyChanged(nameof(this.DescricaoDiasMes));
            OnPropertyChanged(nameof(PossuiMesAnterior));
            OnPropertyChanged(nameof(PossuiProximoMes));
            OnPropertyChanged(nameof(IrParaDataAnterior));
            OnPropertyChanged(nameof(IrParaProximaData));
            OnMesChanged();
            OnPropertyChanged(nameof(Mes));
        }
    }

    /// <summary>
    /// Because this is async void, an exception cannot reach the caller, so every failure is caught
    /// here, shown to the user and logged. Before TelaCarregada is true, a new Mes is only stored
    /// and nothing loads. MesAnterior is refreshed first so the load compares against the period
    /// that matches the current comparison type.
    /// </summary>
    public async void OnMesChanged()
    {
        try
        {
            if (!TelaCarregada)
                return;
            
            if (Mes == null)
                return;
            
            AtualizaMesAnterior();

            await LoadMesAsync(Mes, MesAnterior);
        }
        catch (Exception e)
        {
            MessageBox.Show("Ocorreu um problema ao carregar o Resumo do Mês. Por favor, tente novamente.",
                "Erro ao abrir",
                MessageBoxButton.OK,
                MessageBoxImage.Error);

            Log.Error(e, "[Resumo de Vendas do Mês]: Erro");
        }
    }

    /// <summary>
    /// Gives an empty string instead of null when no month is selected, so bound text never
    /// receives null.
    /// </summary>
    public string NomeMes => Mes?.ToLongString() ?? "";

    public string DescricaoDiasMes => Mes is not null ? GetDescricaoDiasMes(Mes) : "";

    private bool _carregando;

    public bool Carregando
    {
        get => _carregando;
        set
        {
            if(_carregando == value) return;
            
            _carregando = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Always the all-zero Guid rendered as a string, whatever the month or data.
    /// </summary>
    public string GuidModulo => Guid.Empty.ToString();
    /// <summary>
    /// Uses the null-conditional operator, so it yields null when the database is null instead of
    /// throwing.
    /// </summary>
    public Periodo? PeriodoPermitido => _virtualDatabase?.PeriodoPermitido;

    private Periodo? _mesAnterior;

    /// <summary>
    /// Only this class can set it. It also notifies DescricaoDiasMesAnterior because that text is
    /// computed from this period.
    /// </summary>
    public Periodo? MesAnterior
    {
        get => _mesAnterior;
        private set
        {
            if (Equals(_mesAnterior, value)) return;

            _mesAnterior = value;
            OnPropertyChanged(nameof(DescricaoDiasMesAnterior));
            OnPropertyChanged(nameof(MesAnterior));
        }
    }

    /// <summary>
    /// Same description routine as DescricaoDiasMes, with the flag set to true for the comparison
    /// period. It is empty when there is no comparison period.
    /// </summary>
    public string DescricaoDiasMesAnterior => MesAnterior is not null ? GetDescricaoDiasMes(MesAnterior, true) : "";

    public DateOnly PrimeiroDiaComVendas => _virtualDatabase.PeriodoPermitido.Inicial;
    public DateOnly UltimoDiaComVendas => _virtualDatabase.PeriodoPermitido.Final;

    /// <summary>
    /// The comparison is strict. If sales start on the 10th of a month, that month's Inicial (the
    /// 1st) is not later than the 10th, so it has no previous month, while the following month
    /// does.
    /// </summary>
    public bool PossuiMesAnterior => Mes is not null && Mes.Inicial > PrimeiroDiaComVendas;
    /// <summary>
    /// Mirror of PossuiMesAnterior. A month whose Final equals the last sales day has no next
    /// month, because the comparison is strict.
    /// </summary>
    public bool PossuiProximoMes => Mes is not null && Mes.Final < UltimoDiaComVendas;

    /// <summary>
    /// N2 uses the current culture. In pt-BR, 1234.5 becomes "R$ 1.234,50"; in en-US, the same
    /// value becomes "R$ 1,234.50".
    /// </summary>
    private Func<double, string> _formatDinheiro = valor => $"R$ {valor:N2}";
    private bool _conquistasVisivel;

    public Func<double, string> FormatDinheiro
    {
        get => _formatDinheiro;
        set
        {
            // Delegates compare by target and method, so assigning the same lambda instance raises
            // nothing.
            if(Equals(_formatDinheiro, value))
                return;
            
            _formatDinheiro = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Whole days from the last sales day to today. It is 0 when the last day is today, 3 when it
    /// was three days ago, and negative if Final lies in the future.
    /// </summary>
    public int DiasSemImportacao => DateTime.Today.ToDateOnly().Subtract(UltimoDiaComVendas).Days;
    
    private bool _telaGrande;
    public bool TelaGrande
    {
        get => _telaGrande;
        set
        {
            if(_telaGrande == value) return;

            _telaGrande = value;
            OnPropertyChanged();
        }
    }

    private bool _telaCarregada;

    /// <summary>
    /// Acts as a gate for both reload handlers. Setting it to true only raises a notification and
    /// does not trigger a load by itself.
    /// </summary>
    public bool TelaCarregada
    {
        get => _telaCarregada;
        set
        {
            if (_telaCarregada == value) return;

            _telaCarregada = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// True when the last sales day is earlier than yesterday. If today is the 15th, a Final of the
    /// 13th raises the alert and a Final of the 14th does not.
    /// </summary>
    public bool AlertaVendasDiaAtrasado => _virtualDatabase.PeriodoPermitido.Final < DateTime.Today.ToDateOnly().AddDays(-1);

    public bool ConquistasVisivel
    {
        get => _conquistasVisivel;
        set
        {
            if (_conquistasVisivel == value) return;
            
            _conquistasVisivel = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Init-only, so the list of comparison types can be replaced only during construction or an
    /// object initializer. Items can still be added to or removed from the collection later.
    /// </summary>
    public ObservableCollection<TipoComparacaoMesItem> TiposComparacoes
    {
        get => _tiposComparacoes;
        init
        {
            if (Equals(_tiposComparacoes, value)) return;

            _tiposComparacoes = value;
            OnPropertyChanged();
        }
    }

    private TipoComparacaoMesItem? _tipoComparacaoMes;

    public TipoComparacaoMesItem TipoComparacaoMes
    {
        get => _tipoComparacaoMes;
        // OnTipoComparacaoMesChanged runs before the property's own notification, so MesAnterior
        // is already recomputed when listeners react.
        set
        {
            if(Equals(_tipoComparacaoMes, value)) return;

            _tipoComparacaoMes = value;
            OnTipoComparacaoMesChanged();
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// AtualizaMesAnterior runs even before the screen is loaded, which keeps MesAnterior in step
    /// with the selection. The preference is saved only after both the MesAnterior and
    /// TelaCarregada checks pass, so a selection made during initialization is not persisted. With
    /// no month selected, the preference is still saved but nothing loads.
    /// </summary>
    public async void OnTipoComparacaoMesChanged()
    {
        try
        {
            if(TipoComparacaoMes == null) return;
            
            AtualizaMesAnterior();

            if(MesAnterior == null) return;
            
            if (!TelaCarregada)
                return;
            
            // Reads the stored preferences, overwrites only the comparison type and writes them
            // back, so the next screen opening can restore this choice.
            var preferencias = Preferencias.GetPreferencias();
            preferencias.ResumoMes_TipoComparacao = TipoComparacaoMes.TipoComparacao;
            preferencias.Salvar();
            
            if (Mes is null)
                return;
            
            await LoadMesAsync(Mes, MesAnterior);
        }
        catch (Exception e)
        {
            MessageBox.Show("Ocorreu um problema ao carregar o Resumo do Mês. Por favor, tente novamente.",
                "Erro ao abrir",
                MessageBoxButton.OK,
                MessageBoxImage.Error);

            Log.Error(e, "[Resumo de Vendas do Mês]: Erro");
        }
    }

    private List<Cliente> _clientesNovos;

    /// <summary>
    /// List equality here is by reference. Assigning a new list with the same contents still
    /// notifies, while changing the current list in place notifies nothing, including its
    /// description.
    /// </summary>
    public List<Cliente> ClientesNovos
    {
        get => _clientesNovos;
        private set
        {
            if (Equals(_clientesNovos, value)) return;

            _clientesNovos = value;
            OnPropertyChanged(nameof(DescricaoClientesNovos));
            OnPropertyChanged(nameof(ClientesNovos));
        }
    }

    private List<Cliente> _clientesRecuperados;

    public List<Cliente> ClientesRecuperados
    {
        get => _clientesRecuperados;
        private set
        {
            if (Equals(_clientesRecuperados, value)) return;

            _clientesRecuperados = value;
            OnPropertyChanged(nameof(DescricaoClientesRecuperados));
            OnPropertyChanged(nameof(ClientesRecuperados));
        }
    }

    private List<Cliente> _clientesInativos;

    public List<Cliente> ClientesInativos
    {
        get => _clientesInativos;
        private set
        {
            if (Equals(_clientesInativos, value)) return;

            _clientesInativos = value;
            OnPropertyChanged(nameof(DescricaoClientesInativos));
            OnPropertyChanged(nameof(ClientesInativos));
        }
    }

    private List<Cidade> _cidadesNovas;

    public List<Cidade> CidadesNovas
    {
        get => _cidadesNovas;
        private set
        {
            if (Equals(_cidadesNovas, value)) return;

            _cidadesNovas = value;
            OnPropertyChanged(nameof(DescricaoCidadesNovas));
            OnPropertyChanged(nameof(CidadesNovas));
        }
    }

    private List<Estado> _estadosNovos;

    public List<Estado> EstadosNovos
    {
        get => _estadosNovos;
        private set
        {
            if (Equals(_estadosNovos, value)) return;

            _estadosNovos = value;
            OnPropertyChanged(nameof(DescricaoEstadosNovos));
            OnPropertyChanged(nameof(EstadosNovos));
        }
    }

    private List<Representante> _representantesNovos;

    public List<Representante> RepresentantesNovos
    {
        get => _representantesNovos;
        private set
        {
            if (Equals(_representantesNovos, value)) return;

            _representantesNovos = value;
            OnPropertyChanged(nameof(DescricaoRepresentantesNovos));
            OnPropertyChanged(nameof(RepresentantesNovos));
        }
    }
    
    /// <summary>
    /// The singular form applies only when the count is exactly 1. A null list yields null for
    /// Count, which is not 1, so null, 0 and 2 all produce the plural text.
    /// </summary>
    public string DescricaoClientesNovos => ClientesNovos?.Count == 1 ? "cliente novo" : "clientes novos";

    public string DescricaoClientesRecuperados => ClientesRecuperados?.Count == 1 ? "cliente recuperado" : "clientes recuperados";

    public string DescricaoClientesInativos => ClientesInativos?.Count == 1 ? "cliente perdido" : "clientes perdidos";

    public string DescricaoCidadesNovas => CidadesNovas?.Count == 1 ? "cidade nova" : "cidades novas";

    public string DescricaoEstadosNovos => EstadosNovos?.Count == 1 ? "estado novo" : "estados novos";

    public string DescricaoRepresentantesNovos => RepresentantesNovos?.Count == 1 ? "representante novo" : "representantes novos";

    private decimal? _valorTotal;

    public decimal? ValorTotal
    {
        get => _valorTotal;
        private set
        {
            if (Equals(_valorTotal, value)) return;

            _valorTotal = value;
            OnPropertyChanged();
        }
    }

    private decimal? _valorMesAnterior;

    public decimal? ValorMesAnterior
    {
        get => _valorMesAnterior;
        private set
        {
            if (Equals(_valorMesAnterior, value)) return;

            _valorMesAnterior = value;
            OnPropertyChanged();
        }
    }

    private float _evolucaoMes;

    /// <summary>
    /// Uses exact float equality, so any tiny change in the computed evolution raises a
    /// notification.
    /// </summary>
    public float EvolucaoMes
    {
        get => _evolucaoMes;
        private set
        {
            if (_evolucaoMes == value) return;

            _evolucaoMes = value;
            OnPropertyChanged();
        }
    }

    private string? _evolucaoMesFormatada;

    public string? EvolucaoMesFormatada
    {
        get => _evolucaoMesFormatada;
        private set
        {
            // Ordinal comparison treats strings that differ only in case or culture-equivalent
            // characters as different, so those still notify.
            if (string.Equals(_evolucaoMesFormatada, value, StringComparison.Ordinal)) return;

            _evolucaoMesFormatada = value;
            OnPropertyChanged();
        }
    }

    private decimal? _previsaoMes;

    public decimal? PrevisaoMes
    {
        get => _previsaoMes;
        private set
        {
            if (Equals(_previsaoMes, value)) return;

            _previsaoMes = value;
            OnPropertyChanged();
        }
    }

    private bool _bordaSuperiorVisivel;

    public bool BordaSuperiorVisivel
    {
        get => _bordaSuperiorVisivel;
        set
        {
            if (_bordaSuperiorVisivel == value) return;

            _bordaSuperiorVisivel = value;
            OnPropertyChanged();
        }
    }

    private IEnumerable<Indicador>? _principaisIndicadoresDoMes;

    public IEnumerable<Indicador>? PrincipaisIndicadoresDoMes
    {
        get => _principaisIndicadoresDoMes;
        set
        {
            if (Equals(_principaisIndicadoresDoMes, value)) return;

            _principaisIndicadoresDoMes = value;
            OnPropertyChanged();
        }
    }

    private IEnumerable<Indicador>? _indicadoresDoMes;

    public IEnumerable<Indicador>? IndicadoresDoMes
    {
        get => _indicadoresDoMes;
        set
        {
            if (Equals(_indicadoresDoMes, value)) return;

            _indicadoresDoMes = value;
            OnPropertyChanged();
        }
    }
    
    private List<PedidoItemRanking>? _maioresPedidos;

    public List<PedidoItemRanking>? MaioresPedidos
    {
        get => _maioresPedidos;
        set
        {
            if (Equals(_maioresPedidos, value)) return;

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
            if(_mapaVisivel == value) return;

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
            if (Equals(_mapaVendasOptions, value)) return;

            _mapaVendasOptions = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Starts as an empty list rather than null, so bindings can enumerate it before the first
    /// load.
    /// </summary>
    private List<Periodo> _ultimosMeses = new();

    public List<Periodo> UltimosMeses
    {
        get => _ultimosMeses;
        set
        {
            if (Equals(_ultimosMeses, value)) return;

            _ultimosMeses = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// The empty array default means the chart has no series until a load assigns one, rather than
    /// a null source.
    /// </summary>
    private ISeries[] _seriesVendasUltimosMesesGrafico = [];

    public ISeries[] SeriesVendasUltimosMeses
    {
        get => _seriesVendasUltimosMesesGrafico;
        private set
        {
            if (Equals(_seriesVendasUltimosMesesGrafico, value)) return;

            _seriesVendasUltimosMesesGrafico = value;
            OnPropertyChanged();
        }
    }

    private List<Axis> _xVendasUltimosMeses = [];

    public List<Axis> XVendasUltimosMeses
    {
        get => _xVendasUltimosMeses;
        set
        {
            if (Equals(_xVendasUltimosMeses, value)) return;

            _xVendasUltimosMeses = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// MinLimit = 0 keeps the monthly sales axis anchored at zero instead of scaling to the
    /// smallest bar. The field is readonly, so only the init accessor below can replace it.
    /// </summary>
    private readonly List<Axis> _yVendasUltimosMeses = new()
    {
        new Axis()
        {
            MinLimit = 0
        }
    };

    public List<Axis> YVendasUltimosMeses
    {
        get => _yVendasUltimosMeses;
        init
        {
            // An init accessor may assign the readonly field. After construction, the axis list
            // can no longer be replaced, only modified.
            if (Equals(_yVendasUltimosMeses, value)) return;

            _yVendasUltimosMeses = value;
            OnPropertyChanged();
        }
    }
    
    /// <summary>
    /// Has no initializer, so it stays null until a series list is assigned, unlike the other chart
    /// fields, which start empty.
    /// </summary>
    private List<ISeries> _seriesEvolucaoMes;
    public List<ISeries> SeriesEvolucaoMes
    {
        get => _seriesEvolucaoMes;
        set
        {
            if (Equals(_seriesEvolucaoMes, value)) return;

            _seriesEvolucaoMes = value;
            OnPropertyChanged();
        }
    }
    
    private List<Axis> _xEvolucaoMes = [];

    public List<Axis> XEvolucaoMes
    {
        get => _xEvolucaoMes;
        set
        {
            if (Equals(_xEvolucaoMes, value)) return;

            _xEvolucaoMes = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Same zero-based axis as the monthly chart, but this field and its setter allow replacing the
    /// whole axis list at runtime.
    /// </summary>
    private List<Axis> _yEvolucaoMes = new List<Axis>()
    {
        new()
        {
            MinLimit = 0
        }
    };

    public List<Axis> YEvolucaoMes
    {
        get => _yEvolucaoMes;
        set
        {
            if (Equals(_yEvolucaoMes, value)) return;

            _yEvolucaoMes = value;
            OnPropertyChanged();
        }
    }

    private List<RankingChartItem>? _produtosMaisVendidos;

    /// <summary>
    /// Private setter: only this class fills the ranking, and a new list instance is needed for the
    /// chart to be notified.
    /// </summary>
    public List<RankingChartItem>? ProdutosMaisVendidos
    {
        get => _produtosMaisVendidos;
        private set
        {
            if (Equals(_produtosMaisVendidos, value)) return;

            _produtosMaisVendidos = value;
            OnPropertyChanged();
        }
    }

    private List<RankingChartItem>? _maioresRepresentantes;

    public List<RankingChartItem>? MaioresRepresentantes
    {
        get => _maioresRepresentantes;
        private set
        {
            if (Equals(_maioresRepresentantes, value)) return;

            _maioresRepresentantes = value;
            OnPropertyChanged();
        }
    }

    private List<RankingChartItem>? _representantesMaisAtendimentos;

    public List<RankingChartItem>? RepresentantesMaisAtendimentos
    {
        get => _representantesMaisAtendimentos;
        private set
        {
            if (Equals(_representantesMaisAtendimentos, value)) return;

            _representantesMaisAtendimentos = value;
            OnPropertyChanged();
        }
    }

    private List<RankingChartItem>? _maioresClientes;

    public List<RankingChartItem>? MaioresClientes
    {
        get => _maioresClientes;
        private set
        {
            if (Equals(_maioresClientes, value)) return;

            _maioresClientes = value;
            OnPropertyChanged();
        }
    }

    private IEnumerable<ItemRanking>? _maisVendidosMes;

    public IEnumerable<ItemRanking>? MaisVendidosMes
    {
        get => _maisVendidosMes;
        set
        {
            if (Equals(_maisVendidosMes, value)) return;

            _maisVendidosMes = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Raised through OnPropertyChanged by every setter above, with the changed property's name, or
    /// a dependent property's name, as the argument.
    /// </summary>
    public event PropertyChangedEventHandler? PropertyChanged;
    public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;
}
