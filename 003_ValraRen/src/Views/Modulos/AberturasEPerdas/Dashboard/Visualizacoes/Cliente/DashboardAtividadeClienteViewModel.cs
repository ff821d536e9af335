/*
 * Builds a WPF dashboard of customer activity over the selected period from a virtual database,
 * exposing counts, KPIs, per-month chart series and captions as bindable properties that raise
 * PropertyChanged. Load drives everything: it awaits the activity history, then runs the current
 * activity per customer and the activity per month in parallel, and hands all three to
 * AtualizarDashboard. That method updates in a fixed order: dates, KPIs, activity split,
 * activation rate, the monthly new/lost/recovered series with their net and averages, then churn
 * rate. The order matters because later steps read properties that earlier ones fill. The screen
 * width feeds GraficoStep and GraficoRotateLabel, which both depend on the month labels of the net
 * chart.
 */
using LiveCharts;
using LiveCharts.Configurations;
using LiveCharts.Wpf;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using Mes = Cyreren.Helpers.Datas.Mes;
using Cyreren.Helpers.Extensions;
using Cyreren.Services.Model;
using Serilog;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media;
using Views.Modulos.AberturasEPerdas.Dashboard.Visualizacoes.Cliente.MovimentacaoMediaMes;

namespace ValraRen.Views.Modulos.AberturasEPerdas.Dashboard.Visualizacoes.Cliente;

/// <summary>
/// Exposes the dashboard state for data binding; every mutable property raises PropertyChanged only
/// when its value actually changes, and some setters also notify the computed properties that
/// depend on them.
/// </summary>
public class DashboardAtividadeClienteViewModel : INotifyPropertyChanged
{
	/// <summary>
	/// Source of every date range, preference-independent period and customer/sale collection read
	/// by the queries below; set once in the constructor and never null afterwards.
	/// </summary>
	private readonly ValraRen.VirtualDatabase.DataModel.Database _virtualDatabase;

	private bool _moduloVisivel = false;
	private bool _carregando = false;
	private double _larguraTela = 0;

	/// <summary>
	/// Copied from the activity settings in AtualizaDatas so the view can show how many months
	/// without a sale make a customer inactive.
	/// </summary>
	private int _quantidadeMesesInatividade = 0;

	private DateOnly _dataInicialSelecionada;
	private DateOnly _dataFinalSelecionada;
	private string _descricaoPeriodoSelecionado;
	/// <summary>
	/// True when the selected start differs from the start of the allowed period, set in
	/// AtualizaDatas.
	/// </summary>
	private bool _observacaoDataInicialVisivel = false;

	private int _quantidadeClientes = 0;
	private int _quantidadeAtivada = 0;
	private double _mediaDiasSemVendas = 0;
	private double _tempoDeVida = 0;
	private decimal _ltv = 0;

	/// <summary>
	/// These hold deferred LINQ queries built by the GetClientes*Periodo methods, so every Count()
	/// on them re-runs the join.
	/// </summary>
	private IEnumerable<ValraRen.VirtualDatabase.DataModel.Cliente> _clientesAbertosPeriodo;
	private IEnumerable<ValraRen.VirtualDatabase.DataModel.Cliente> _clientesPerdidosPeriodo;
	private IEnumerable<ValraRen.VirtualDatabase.DataModel.Cliente> _clientesRecuperadosPeriodo;

	private string _clientesAbertosPorMesDescricao;
	private string _clientesPerdidosPorMesDescricao;
	private string _clientesRecuperadosPorMesDescricao;
	private string _saldoPorMesDescricao;

	/// <summary>
	/// Net monthly average (new + recovered − lost), set in AtualizaMediaPorMes alongside its
	/// caption.
	/// </summary>
	private double _saldoPorMes = 0;

	private MovimentacaoMediaMesParams _movimentacaoMediaMesParams;

	/// <summary>
	/// Always filled with all five activity types by AtualizaGraficoAtividadeClientes, so bindings
	/// can index any of them.
	/// </summary>
	private Dictionary<eTipoAtividade, int> _quantidadePorAtividade;

	/// <summary>
	/// Default captions shown before the first load; AtualizaGraficoAtividadeClientes replaces them
	/// with counts and percentages.
	/// </summary>
	private string _tituloAtivos = "Ativos";
	private string _tituloNovos = "Novos";
	private string _tituloRecuperados = "Recuperados";
	private string _tituloQuaseInativos = "Quase inativos";
	private string _tituloInativos = "Inativos";

	/// <summary>
	/// Number of customers whose current activity is Inativo, as counted by GetTotalPorAtividade.
	/// </summary>
	private int _quantidadeClientesInativos = 0;

	/// <summary>
	/// Each activity series holds exactly one value at index 0, which
	/// AtualizaGraficoAtividadeClientes overwrites in place instead of replacing the collection.
	/// </summary>
	private ChartValues<int> _clientesAtivos = new ChartValues<int> { 0 };
	private ChartValues<int> _clientesNovos = new ChartValues<int> { 0 };
	private ChartValues<int> _clientesRecuperados = new ChartValues<int> { 0 };
	private ChartValues<int> _clientesQuaseInativos = new ChartValues<int> { 0 };
	private ChartValues<int> _clientesInativos = new ChartValues<int> { 0 };

	/// <summary>
	/// Whole-number percentage of non-inactive customers, computed by
	/// AtualizaGraficoAtivacaoClientes.
	/// </summary>
	private int _taxaAtivacaoClientes = 0;

	/// <summary>
	/// Average monthly churn as a percentage, filled last by AtualizaGraficoChurnRateClientesAsync.
	/// </summary>
	private double _churnRateClientes = 0;

	/// <summary>
	/// How many axis labels to skip; 1 means every month label is drawn.
	/// </summary>
	private int _graficoStep = 1;
	/// <summary>
	/// Label rotation in degrees: 0 when labels fit horizontally, −45 otherwise.
	/// </summary>
	private double _graficoRotateLabel = 0;

	private IList<string> _labelsDatasSaldoClientes;
	/// <summary>
	/// Net-customers series; each item carries the month and the new, lost and recovered counts
	/// behind its value.
	/// </summary>
	private ChartValues<GraficoSaldoItem> _seriesSaldoClientes = new ChartValues<GraficoSaldoItem>();
	/// <summary>
	/// Mapper bound for the net chart, rebuilt on each update so bar colour follows the sign of the
	/// value.
	/// </summary>
	private CartesianMapper<GraficoSaldoItem> _saldoMapper;

	private IList<string> _labelsDatasClientesNovos;
	private ChartValues<GraficoItem> _seriesClientesNovos = new ChartValues<GraficoItem>();

	private IList<string> _labelsDatasClientesPerdidos;
	private ChartValues<GraficoItem> _seriesClientesPerdidos = new ChartValues<GraficoItem>();

	/// <summary>
	/// Number of leading months whose bar labels are hidden in the lost-customers chart.
	/// </summary>
	private int _mesesSemClientesPerdidos = 0;

	private IList<string> _labelsDatasClientesRecuperados;
	private ChartValues<GraficoItem> _seriesClientesRecuperados = new ChartValues<GraficoItem>();

	/// <summary>
	/// Same role as _mesesSemClientesPerdidos for the recovered chart; it can be −1, which hides no
	/// label.
	/// </summary>
	private int _mesesSemClientesRecuperados = 0;

	public event PropertyChangedEventHandler PropertyChanged;

	/// <summary>
	/// A null database is rejected with ArgumentException; the chart mappers are registered right
	/// after, before any series is filled.
	/// </summary>
	public DashboardAtividadeClienteViewModel(ValraRen.VirtualDatabase.DataModel.Database virtualDatabase)
	{
		_virtualDatabase = virtualDatabase ?? throw new ArgumentException("Virtual database obrigatório", nameof(virtualDatabase));
		ConfiguraGraficos();
	}

	public bool ModuloVisivel
	{
		get => _moduloVisivel;
		set
		{
			if (_moduloVisivel == value) return;
			_moduloVisivel = value;
			OnPropertyChanged();
		}
	}

	public bool Carregando
	{
		get => _carregando;
		set
		{
			if (_carregando == value) return;
			_carregando = value;
			OnPropertyChanged();
		}
	}

	/// <summary>
	/// Threshold for the wide layout; a width of exactly 1000 already counts as large.
	/// </summary>
	public bool TelaGrande => LarguraTela >= 1000;

	public double LarguraTela
	{
		get => _larguraTela;
		set
		{
			if (_larguraTela == value) return;
			_larguraTela = value;

			// TelaGrande is raised before the chart settings are recomputed, and the width itself
			// last.
			OnPropertyChanged(nameof(TelaGrande));
			OnLarguraTelaChanged();

			OnPropertyChanged();
		}
	}

	/// <summary>
	/// Recomputes label skipping and rotation for the current width; both return early until the
	/// net chart has labels.
	/// </summary>
	public void OnLarguraTelaChanged()
	{
		AtualizaGraficoStep();
		AtualizaGraficoRotateLabel();
	}


	public int QuantidadeMesesInatividade
	{
		get => _quantidadeMesesInatividade;
		set
		{
			if (_quantidadeMesesInatividade == value) return;
			_quantidadeMesesInatividade = value;
			OnPropertyChanged();
		}
	}

	public DateOnly DataInicialSelecionada
	{
		get => _dataInicialSelecionada;
		set
		{
			if (_dataInicialSelecionada == value) return;
			_dataInicialSelecionada = value;
			OnPropertyChanged();
		}
	}

	public DateOnly DataFinalSelecionada
	{
		get => _dataFinalSelecionada;
		set
		{
			if (_dataFinalSelecionada == value) return;
			_dataFinalSelecionada = value;
			OnPropertyChanged();
		}
	}

	public string DescricaoPeriodoSelecionado
	{
		get => _descricaoPeriodoSelecionado;
		set
		{
			if (_descricaoPeriodoSelecionado == value) return;
			_descricaoPeriodoSelecionado = value;
			OnPropertyChanged();
		}
	}

	public bool ObservacaoDataInicialVisivel
	{
		get => _observacaoDataInicialVisivel;
		set
		{
			if (_observacaoDataInicialVisivel == value) return;
			_observacaoDataInicialVisivel = value;
			OnPropertyChanged();
		}
	}

	public int QuantidadeClientes
	{
		get => _quantidadeClientes;
		set
		{
			if (_quantidadeClientes == value) return;
			_quantidadeClientes = value;
			OnPropertyChanged();
		}
	}

	public int QuantidadeAtivada
	{
		get => _quantidadeAtivada;
		set
		{
			if (_quantidadeAtivada == value) return;
			_quantidadeAtivada = value;
			OnPropertyChanged();
		}
	}

	public double MediaDiasSemVendas
	{
		get => _mediaDiasSemVendas;
		set
		{
			if (_mediaDiasSemVendas == value) return;
			_mediaDiasSemVendas = value;
			OnPropertyChanged();
		}
	}

	public double TempoDeVida
	{
		get => _tempoDeVida;
		set
		{
			if (_tempoDeVida == value) return;
			_tempoDeVida = value;
			OnPropertyChanged();
		}
	}

	public decimal LTV
	{
		get => _ltv;
		set
		{
			if (_ltv == value) return;
			_ltv = value;
			OnPropertyChanged();
		}
	}

	/// <summary>
	/// Assigning a new query notifies the count and caption derived from it as well, since those
	/// are computed on read.
	/// </summary>
	public IEnumerable<ValraRen.VirtualDatabase.DataModel.Cliente> ClientesAbertosPeriodo
	{
		get => _clientesAbertosPeriodo;
		set
		{
			// Equals here compares references for the query objects, so each newly built query
			// always counts as a change.
			if (Equals(_clientesAbertosPeriodo, value)) return;
			_clientesAbertosPeriodo = value;
			OnPropertyChanged(nameof(QuantidadeClientesAbertosPeriodo));
			OnPropertyChanged(nameof(ClientesAbertosPeriodoDescricao));
			OnPropertyChanged();
		}
	}

	public IEnumerable<ValraRen.VirtualDatabase.DataModel.Cliente> ClientesPerdidosPeriodo
	{
		get => _clientesPerdidosPeriodo;
		set
		{
			if (Equals(_clientesPerdidosPeriodo, value)) return;
			_clientesPerdidosPeriodo = value;
			OnPropertyChanged(nameof(QuantidadeClientesPerdidosPeriodo));
			OnPropertyChanged(nameof(ClientesPerdidosPeriodoDescricao));
			OnPropertyChanged();
		}
	}

	/// <summary>
	/// Unlike the other two lists, this one has no caption property, so only the count is notified.
	/// </summary>
	public IEnumerable<ValraRen.VirtualDatabase.DataModel.Cliente> ClientesRecuperadosPeriodo
	{
		get => _clientesRecuperadosPeriodo;
		set
		{
			if (Equals(_clientesRecuperadosPeriodo, value)) return;
			_clientesRecuperadosPeriodo = value;
			OnPropertyChanged(nameof(QuantidadeClientesRecuperadosPeriodo));
			OnPropertyChanged();
		}
	}

	/// <summary>
	/// Counts re-enumerate the stored query on every read; a null list reads as 0.
	/// </summary>
	public double QuantidadeClientesAbertosPeriodo => ClientesAbertosPeriodo?.Count() ?? 0;

	public double QuantidadeClientesPerdidosPeriodo => ClientesPerdidosPeriodo?.Count() ?? 0;

	public double QuantidadeClientesRecuperadosPeriodo => ClientesRecuperadosPeriodo?.Count() ?? 0;

	/// <summary>
	/// Exactly one customer gets the singular form; any other count, including 0, uses N0 grouping,
	/// e.g. 1234 gives "1,234 clientes abertos" in an en-US culture.
	/// </summary>
	public string ClientesAbertosPeriodoDescricao =>
		QuantidadeClientesAbertosPeriodo == 1 ? "1 cliente aberto" : $"{QuantidadeClientesAbertosPeriodo:N0} clientes abertos";

	public string ClientesPerdidosPeriodoDescricao =>
		QuantidadeClientesPerdidosPeriodo == 1 ? "1 cliente perdido" : $"{QuantidadeClientesPerdidosPeriodo:N0} clientes perdidos";

	public string ClientesAbertosPorMesDescricao
	{
		get => _clientesAbertosPorMesDescricao;
		private set
		{
			if (string.Equals(_clientesAbertosPorMesDescricao, value, StringComparison.Ordinal)) return;
			_clientesAbertosPorMesDescricao = value;
			OnPropertyChanged();
		}
	}

	public string ClientesPerdidosPorMesDescricao
	{
		get => _clientesPerdidosPorMesDescricao;
		private set
		{
			if (string.Equals(_clientesPerdidosPorMesDescricao, value, StringComparison.Ordinal)) return;
			_clientesPerdidosPorMesDescricao = value;
			OnPropertyChanged();
		}
	}

	public string ClientesRecuperadosPorMesDescricao
	{
		get => _clientesRecuperadosPorMesDescricao;
		private set
		{
			if (string.Equals(_clientesRecuperadosPorMesDescricao, value, StringComparison.Ordinal)) return;
			_clientesRecuperadosPorMesDescricao = value;
			OnPropertyChanged();
		}
	}

	public string SaldoPorMesDescricao
	{
		get => _saldoPorMesDescricao;
		private set
		{
			if (string.Equals(_saldoPorMesDescricao, value, StringComparison.Ordinal)) return;
			_saldoPorMesDescricao = value;
			OnPropertyChanged();
		}
	}

	public double SaldoPorMes
	{
		get => _saldoPorMes;
		private set
		{
			if (_saldoPorMes == value) return;
			_saldoPorMes = value;
			OnPropertyChanged();
		}
	}

	public MovimentacaoMediaMesParams MovimentacaoMediaMesParams
	{
		get => _movimentacaoMediaMesParams;
		private set
		{
			if (Equals(_movimentacaoMediaMesParams, value)) return;
			_movimentacaoMediaMesParams = value;
			OnPropertyChanged();
		}
	}

	public Dictionary<eTipoAtividade, int> QuantidadePorAtividade
	{
		get => _quantidadePorAtividade;
		private set
		{
			if (Equals(_quantidadePorAtividade, value)) return;
			_quantidadePorAtividade = value;
			OnPropertyChanged();
		}
	}

	public string TituloAtivos
	{
		get => _tituloAtivos;
		set
		{
			if (string.Equals(_tituloAtivos, value, StringComparison.Ordinal)) return;
			_tituloAtivos = value;
			OnPropertyChanged();
		}
	}

	public string TituloNovos
	{
		get => _tituloNovos;
		set
		{
			if (string.Equals(_tituloNovos, value, StringComparison.Ordinal)) return;
			_tituloNovos = value;
			OnPropertyChanged();
		}
	}

	public string TituloRecuperados
	{
		get => _tituloRecuperados;
		set
		{
			if (string.Equals(_tituloRecuperados, value, StringComparison.Ordinal)) return;
			_tituloRecuperados = value;
			OnPropertyChanged();
		}
	}

	public string TituloQuaseInativos
	{
		get => _tituloQuaseInativos;
		set
		{
			if (string.Equals(_tituloQuaseInativos, value, StringComparison.Ordinal)) return;
			_tituloQuaseInativos = value;
			OnPropertyChanged();
		}
	}

	public string TituloInativos
	{
		get => _tituloInativos;
		set
		{
			if (string.Equals(_tituloInativos, value, StringComparison.Ordinal)) return;
			_tituloInativos = value;
			OnPropertyChanged();
		}
	}

	public int QuantidadeClientesInativos
	{
		get => _quantidadeClientesInativos;
		private set
		{
			if (_quantidadeClientesInativos == value) return;
			_quantidadeClientesInativos = value;
			OnPropertyChanged();
		}
	}

	public ChartValues<int> ClientesAtivos
	{
		get => _clientesAtivos;
		set
		{
			if (Equals(_clientesAtivos, value)) return;
			_clientesAtivos = value;
			OnPropertyChanged();
		}
	}

	public ChartValues<int> ClientesNovos
	{
		get => _clientesNovos;
		set
		{
			if (Equals(_clientesNovos, value)) return;
			_clientesNovos = value;
			OnPropertyChanged();
		}
	}

	public ChartValues<int> ClientesRecuperados
	{
		get => _clientesRecuperados;
		set
		{
			if (Equals(_clientesRecuperados, value)) return;
			_clientesRecuperados = value;
			OnPropertyChanged();
		}
	}

	public ChartValues<int> ClientesQuaseInativos
	{
		get => _clientesQuaseInativos;
		set
		{
			if (Equals(_clientesQuaseInativos, value)) return;
			_clientesQuaseInativos = value;
			OnPropertyChanged();
		}
	}

	public ChartValues<int> ClientesInativos
	{
		get => _clientesInativos;
		set
		{
			if (Equals(_clientesInativos, value)) return;
			_clientesInativos = value;
			OnPropertyChanged();
		}
	}

	public int TaxaAtivacaoClientes
	{
		get => _taxaAtivacaoClientes;
		set
		{
			if (_taxaAtivacaoClientes == value) return;
			_taxaAtivacaoClientes = value;
			OnPropertyChanged();
		}
	}

	public double ChurnRateClientes
	{
		get => _churnRateClientes;
		set
		{
			if (_churnRateClientes == value) return;
			_churnRateClientes = value;
			OnPropertyChanged();
		}
	}

	/// <summary>
	/// FormatterPercentual appends % to the raw value with no rounding, while the next formatter
	/// rounds to one decimal.
	/// </summary>
	public Func<double, string> FormatterPercentual => value => value.ToString() + "%";
	public Func<double, string> FormatterPercentualComUmaCasa => value => $"{value:N1}%";
	/// <summary>
	/// Prefixes a plus only for positive values: 3 gives "+3", −2 gives "-2" and 0 gives "0".
	/// </summary>
	public Func<double, string> FormatterSinal => value => value > 0 ? $"+{value}" : value.ToString();

	public int GraficoStep
	{
		get => _graficoStep;
		set
		{
			if (_graficoStep == value) return;
			_graficoStep = value;
			OnPropertyChanged();
		}
	}

	public double GraficoRotateLabel
	{
		get => _graficoRotateLabel;
		set
		{
			if (_graficoRotateLabel == value) return;
			_graficoRotateLabel = value;
			OnPropertyChanged();
		}
	}

	public IList<string> LabelsDatasSaldoClientes
	{
		get => _labelsDatasSaldoClientes;
		set
		{
			if (Equals(_labelsDatasSaldoClientes, value)) return;
			_labelsDatasSaldoClientes = value;
			OnPropertyChanged();
		}
	}

	public ChartValues<GraficoSaldoItem> SeriesSaldoClientes
	{
		get => _seriesSaldoClientes;
		set
		{
			if (Equals(_seriesSaldoClientes, value)) return;
			_seriesSaldoClientes = value;
			OnPropertyChanged();
		}
	}

	public CartesianMapper<GraficoSaldoItem> SaldoMapper
	{
		get => _saldoMapper;
		set
		{
			if (Equals(_saldoMapper, value)) return;
			_saldoMapper = value;
			OnPropertyChanged();
		}
	}


	public IList<string> LabelsDatasClientesNovos
	{
		get => _labelsDatasClientesNovos;
		set
		{
			if (Equals(_labelsDatasClientesNovos, value)) return;
			_labelsDatasClientesNovos = value;
			OnPropertyChanged();
		}
	}

	public ChartValues<GraficoItem> SeriesClientesNovos
	{
		get => _seriesClientesNovos;
		set
		{
			if (Equals(_seriesClientesNovos, value)) return;
			_seriesClientesNovos = value;
			OnPropertyChanged();
		}
	}

	public IList<string> LabelsDatasClientesPerdidos
	{
		get => _labelsDatasClientesPerdidos;
		set
		{
			if (Equals(_labelsDatasClientesPerdidos, value)) return;
			_labelsDatasClientesPerdidos = value;
			OnPropertyChanged();
		}
	}

	public ChartValues<GraficoItem> SeriesClientesPerdidos
	{
		get => _seriesClientesPerdidos;
		set
		{
			if (Equals(_seriesClientesPerdidos, value)) return;
			_seriesClientesPerdidos = value;
			OnPropertyChanged();
		}
	}

	public int MesesSemClientesPerdidos
	{
		get => _mesesSemClientesPerdidos;
		set
		{
			if (_mesesSemClientesPerdidos == value) return;
			_mesesSemClientesPerdidos = value;
			OnPropertyChanged(nameof(LabelPointPerdidos));
			OnPropertyChanged();
		}
	}

	/// <summary>
	/// X is the point index, because the mappers use the index as X; with MesesSemClientesPerdidos
	/// = 3, points 0–2 show no label and point 3 shows its Y value in N0 format. The setter raises
	/// this property again so the chart re-reads the lambda.
	/// </summary>
	public Func<ChartPoint, string> LabelPointPerdidos =>
		point => point.X < MesesSemClientesPerdidos ? "" : point.Y.ToString("N0");

	public IList<string> LabelsDatasClientesRecuperados
	{
		get => _labelsDatasClientesRecuperados;
		set
		{
			if (Equals(_labelsDatasClientesRecuperados, value)) return;
			_labelsDatasClientesRecuperados = value;
			OnPropertyChanged();
		}
	}

	public ChartValues<GraficoItem> SeriesClientesRecuperados
	{
		get => _seriesClientesRecuperados;
		set
		{
			if (Equals(_seriesClientesRecuperados, value)) return;
			_seriesClientesRecuperados = value;
			OnPropertyChanged();
		}
	}

	/// <summary>
	/// Its setter also notifies LabelPointRecuperados, so the chart re-reads which leading labels
	/// to hide.
	/// </summary>
	public int MesesSemClientesRecuperados
	{
		get => _mesesSemClientesRecuperados;
		private set
		{
			if (_mesesSemClientesRecuperados == value) return;
			_mesesSemClientesRecuperados = value;
			OnPropertyChanged(nameof(LabelPointRecuperados));
			OnPropertyChanged();
		}
	}

	/// <summary>
	/// Same rule as LabelPointPerdidos; a value of −1 leaves every point labelled.
	/// </summary>
	public Func<ChartPoint, string> LabelPointRecuperados =>
		point => point.X < MesesSemClientesRecuperados ? "" : point.Y.ToString("N0");

	/// <summary>
	/// Entry point for a refresh. The history is awaited before the parallel work starts.
	/// ModuloVisivel becomes true in the finally block on success, cancellation and error alike.
	/// Cancellation ends the load without logging an error.
	/// </summary>
	public async Task Load(CancellationToken ct)
	{
		Log.Information($"[Dashboard de atividade de clientes]: Iniciando");
		Carregando = true;

		try
		{
			// Read once here and shared by the three loading calls so they classify activity with
			// the same settings.
			var configuracoesAtividade = ConfiguracoesAtividade.GetFromPreferences();

			// The null argument is passed through unchanged; this history feeds the lost and
			// recovered monthly series.
			var historicoClientes = await AtividadeService.GetHistoricoElementoAsync(
				 _virtualDatabase.PeriodoPermitido, _virtualDatabase.PeriodoSelecionado,
				 new ValraRen.Model.Elemento.Cliente(_virtualDatabase), configuracoesAtividade,
				 Preferencias.GetPreferencias().DesconsiderarDevolucoes,
				 null,
				 ct
			);

			// Current activity at the selected end date, kept only for customers whose last sale
			// is on or after the selected start. Every list built from it later inherits that
			// filter.
			var atividadeAtualClientesTask = Task.Run(() =>
				AtividadeService.GetAtividadeNaData(
					new ValraRen.Model.Elemento.Cliente(_virtualDatabase),
					_virtualDatabase.DataFinalSelecionada,
					_virtualDatabase.PeriodoSelecionado,
					_virtualDatabase.PeriodoPermitido,
					configuracoesAtividade,
					Preferencias.GetPreferencias().DesconsiderarDevolucoes
				).Where(cliente => cliente.UltimaVenda >= _virtualDatabase.DataInicialSelecionada).ToList(),
				ct
			);

			// Per-month activity, used by the churn rate; the token passed to Task.Run only stops
			// the work from starting, not a run already in progress.
			var atividadePorPeriodoTask = Task.Run(() => GetAtividadePorPeriodo(), ct);

			// Gives cancellation a chance to abort before waiting on the two background
			// computations.
			ct.ThrowIfCancellationRequested();

			// Both tasks must finish before the dashboard is updated; if either throws, the
			// exception surfaces here and reaches the catch blocks.
			await Task.WhenAll(atividadeAtualClientesTask, atividadePorPeriodoTask);

			Carregando = false;

			// Awaiting completed tasks just unwraps their results.
			var clienteTipoAtividades = await atividadeAtualClientesTask;
			var atividadePorPeriodo = await atividadePorPeriodoTask;

			await AtualizarDashboard(clienteTipoAtividades, atividadePorPeriodo, historicoClientes, ct);

			Log.Information($"[Dashboard de atividade de clientes]: Carregado com sucesso");
			Carregando = false;

		}
		catch (OperationCanceledException) { }
		catch (Exception ex)
		{
			Log.Error(ex, "[Dashboard de atividade de clientes]: Erro");
			Carregando = false;
		}
		finally
		{
			// Runs on every exit path, so the module becomes visible even after an error or
			// cancellation.
			ModuloVisivel = true;
			Log.Information($"[Dashboard de atividade de clientes]: Concluído");
		}
	}

	/// <summary>
	/// Registers application-wide mappers: X is the item's position in its series and Y its
	/// Quantidade, which is why label rules elsewhere compare point.X with month counts.
	/// </summary>
	private void ConfiguraGraficos()
	{
		Charting.For<GraficoItem>(
			Mappers.Xy<GraficoItem>()
				.X((value, index) => index)
				.Y(value => value.Quantidade),
			SeriesOrientation.Horizontal);

		Charting.For<GraficoSaldoItem>(
			Mappers.Xy<GraficoSaldoItem>()
				.X((value, index) => index)
				.Y(value => value.Quantidade),
			SeriesOrientation.Horizontal);
	}

	/// <summary>
	/// Applies the loaded data in dependency order: KPIs set QuantidadeClientes before GetLTV reads
	/// it, and the history charts fill the series before the net chart and averages read them. With
	/// no sales it returns before validating, leaving previous values on screen.
	/// </summary>
	private async Task AtualizarDashboard(List<ElementoTipoAtividade> clienteTipoAtividades, Dictionary<Periodo, List<ElementoTipoAtividade>> atividadePorPeriodo, List<AtividadeHistoricoEntidade> historicoClientes, CancellationToken ct)
	{
		ct.ThrowIfCancellationRequested();
		// SemResultado is checked first, so a database without sales never reaches the null checks
		// below.
		if (SemResultado()) return;

		if (clienteTipoAtividades == null)
			throw new ArgumentNullException(nameof(clienteTipoAtividades));
		if (atividadePorPeriodo == null)
			throw new ArgumentNullException(nameof(atividadePorPeriodo));
		if (historicoClientes == null)
			throw new ArgumentNullException(nameof(historicoClientes));


		// The dictionary always has all five activity keys, so the Inativo lookups below cannot
		// miss.
		var totalPorAtividade = GetTotalPorAtividade(clienteTipoAtividades);
		var quantidadeClientes = clienteTipoAtividades?.Count ?? 0;

		AtualizaDatas();
		AtualizaKPIs(quantidadeClientes, totalPorAtividade[eTipoAtividade.Inativo], clienteTipoAtividades, ct);
		AtualizaGraficoAtividadeClientes(totalPorAtividade);
		AtualizaGraficoAtivacaoClientes(quantidadeClientes, totalPorAtividade[eTipoAtividade.Inativo]);
		// Awaited before the churn step so the series and their derived captions are in place
		// first.
		await AtualizaGraficosHistoricos(clienteTipoAtividades, atividadePorPeriodo, historicoClientes);
		// Churn runs last and on the thread pool, since it recomputes activity for every month of
		// the period.
		await AtualizaGraficoChurnRateClientesAsync(atividadePorPeriodo, ct);
	}

	/// <summary>
	/// Copies the selected range and the inactivity threshold into bindable properties for the
	/// header.
	/// </summary>
	private void AtualizaDatas()
	{
		this.DataInicialSelecionada = _virtualDatabase.DataInicialSelecionada;
		this.DataFinalSelecionada = _virtualDatabase.DataFinalSelecionada;
		this.DescricaoPeriodoSelecionado = DateTimeHelpers.GetRangeString(_virtualDatabase.DataInicialSelecionada, _virtualDatabase.DataFinalSelecionada);

		this.QuantidadeMesesInatividade = ConfiguracoesAtividade.GetFromPreferences().MesesParaSeTornarInativo;

		// Shows the note whenever the selected start is not the first day of the allowed activity
		// window.
		this.ObservacaoDataInicialVisivel = _virtualDatabase.PeriodoPermitido.Inicial != _virtualDatabase.DataInicialSelecionada;
	}

	/// <summary>
	/// Step is chosen so each drawn label gets about 30 pixels: 600 wide with 60 labels gives 10 px
	/// per label and a step of 30 / 10 = 3.
	/// </summary>
	private void AtualizaGraficoStep()
	{
		if (LabelsDatasSaldoClientes == null) return;

		int quantidadeClientes = LabelsDatasSaldoClientes.Count;

		// The variable holds the label count, not a customer count.
		double step = 30.0 / (LarguraTela / quantidadeClientes);

		// Steps below 1 are raised to 1; Convert.ToInt32 rounds to the nearest integer, with
		// halves going to the even number, so 2.5 becomes 2.
		GraficoStep = Convert.ToInt32(step < 1 ? 1 : step);
	}

	/// <summary>
	/// Rotates labels when each one gets 100 px or less: 1200 px over 10 labels is 120 px, so they
	/// stay flat, while 12 labels give exactly 100 px and rotate to −45.
	/// </summary>
	private void AtualizaGraficoRotateLabel()
	{
		if (LabelsDatasSaldoClientes == null) return;

		int quantidade = LabelsDatasSaldoClientes.Count;
		double larguraPorLabel = LarguraTela / quantidade;

		const double larguraMinimaParaHorizontal = 100;

		GraficoRotateLabel = larguraPorLabel > larguraMinimaParaHorizontal ? 0 : -45;
	}

	/// <summary>
	/// Sets the headline numbers. QuantidadeClientes must be assigned before GetLTV, which divides
	/// by it. The opened, lost and recovered lists come from the same current-activity list that
	/// Load filtered by last sale.
	/// </summary>
	private void AtualizaKPIs(int quantidadeClientes, int quantidadeClientesInativos, List<ElementoTipoAtividade> clientesTiposAtividades, CancellationToken ct)
	{
		ct.ThrowIfCancellationRequested();

		QuantidadeClientes = quantidadeClientes;
		QuantidadeClientesInativos = quantidadeClientesInativos;
		// Active here means every status except Inativo, so new, recovered and almost-inactive
		// customers are included.
		QuantidadeAtivada = quantidadeClientes - quantidadeClientesInativos;

		// Measured from today's date, not from the selected end. Last sales 10 and 30 days ago
		// average to 20 days. With no customers it stays 0 instead of calling Average on an empty
		// list.
		MediaDiasSemVendas = QuantidadeClientes == 0 ? 0 : clientesTiposAtividades.Average(c => DateTime.Today.ToDateOnly().Subtract(c.UltimaVenda).Days);

		// Lifetime uses all sales up to the selected end, not just those inside the selected
		// period.
		TempoDeVida = GetTempoDeVida();

		LTV = GetLTV();

		ct.ThrowIfCancellationRequested();
		// This uses the same settings as the current-activity query in Load, but on the day before
		// the selected start and without the last-sale filter. It therefore includes customers whose last sale precedes the
		// selected start, and serves as the earlier state for recovered customers.
		var clientesTiposAtividadesPeriodoAnterior = AtividadeService.GetAtividadeNaData(
				new ValraRen.Model.Elemento.Cliente(_virtualDatabase),
				_virtualDatabase.DataInicialSelecionada.AddDays(-1),
				_virtualDatabase.PeriodoSelecionado,
				_virtualDatabase.PeriodoPermitido,
				ConfiguracoesAtividade.GetFromPreferences(),
				Preferencias.GetPreferencias().DesconsiderarDevolucoes
			).ToList();
		// Each assignment raises the count and caption notifications of its property.
		ClientesAbertosPeriodo = GetClientesAbertosPeriodo(clientesTiposAtividades);
		ClientesPerdidosPeriodo = GetClientesPerdidosPeriodo(clientesTiposAtividades);
		// Needs the snapshot from the day before the selected start to know who was inactive
		// before the period.
		ClientesRecuperadosPeriodo = GetClientesRecuperadosPeriodo(clientesTiposAtividades, clientesTiposAtividadesPeriodoAnterior);
	}

	/// <summary>
	/// Averages, per customer with sales up to the selected end, the days from first to last sale
	/// as given by DiasAte. A customer with one sale adds 0; spans of 0 and 100 average to 50.
	/// </summary>
	private double GetTempoDeVida()
	{
		// The join drops sales whose ClienteID has no match in ClientesForaPeriodo, and groups by
		// customer ID so each customer counts once.
		var datasDeVendaPorCliente = _virtualDatabase.ClientesForaPeriodo
			.Join(_virtualDatabase.VendasForaPeriodo,
				  cliente => cliente.ID,
				  venda => venda.ClienteID,
				  (cliente, venda) => new { cliente, venda })
			.Where(a => a.venda.Emissao <= _virtualDatabase.DataFinalSelecionada)
			.GroupBy(a => a.cliente.ID)
			.Select(g => new
			{
				ClienteID = g.Key,
				DiasDeVendas = g.Min(x => x.venda.Emissao).DiasAte(g.Max(x => x.venda.Emissao))
			});

		// Averaged over customers, not over sales.
		var mediaTempoDeVida = datasDeVendaPorCliente.Average(x => x.DiasDeVendas);

		return mediaTempoDeVida;
	}

	/// <summary>
	/// Sums item values of every sale issued up to the selected end and divides by the current
	/// customer count: 50,000 over 200 customers gives 250. QuantidadeClientes must already be set
	/// by AtualizaKPIs.
	/// </summary>
	public decimal GetLTV()
	{
		var valorTotalDeVendas = _virtualDatabase.VendasForaPeriodo
			.Join(_virtualDatabase.VendasProdutoForaPeriodo,
				venda => venda.ID,
				vendaProduto => vendaProduto.VendaID,
				(venda, vendaProduto) => new { venda, vendaProduto })
			.Where(a => a.venda.Emissao <= _virtualDatabase.DataFinalSelecionada)
			.Select(a => a.vendaProduto.Valor)
			.Sum();

		// Decimal division, so the result keeps decimal precision rather than being rounded.
		var ltv = valorTotalDeVendas / QuantidadeClientes;

		return ltv;
	}

	/// <summary>
	/// Both date bounds are inclusive; since the input list was filtered by last sale, only
	/// customers whose last sale also falls on or after the selected start can appear. The result
	/// is a deferred query.
	/// </summary>
	private IEnumerable<ValraRen.VirtualDatabase.DataModel.Cliente> GetClientesAbertosPeriodo(List<ElementoTipoAtividade> clientesTiposAtividades)
	{
		// Encontra os IDs dos clientes cuja primeira venda ocorreu dentro do período selecionado
		var clientesQueAbriramNoPeriodo = clientesTiposAtividades
			.Where(x => x.PrimeiraVenda >= _virtualDatabase.DataInicialSelecionada &&
						x.PrimeiraVenda <= _virtualDatabase.DataFinalSelecionada)
			.Select(x => x.ElementoID);

		// Busca os objetos completos dos clientes a partir de seus IDs
		var clientesAbertos = clientesQueAbriramNoPeriodo
			.Join(_virtualDatabase.ClientesForaPeriodo,
				  clienteID => clienteID,
				  cliente => cliente.ID,
				  (clienteID, cliente) => cliente);

		// A customer appears once per matching row in ClientesForaPeriodo; IDs with no match are
		// dropped.
		return clientesAbertos;
	}

	/// <summary>
	/// A customer counts as lost when the day it turned inactive, its last sale plus the configured
	/// months, falls inside the selected range, both ends inclusive. With 6 months, a customer
	/// whose last sale was six months before a day inside the range is counted.
	/// </summary>
	private IEnumerable<ValraRen.VirtualDatabase.DataModel.Cliente> GetClientesPerdidosPeriodo(List<ElementoTipoAtividade> clientesTiposAtividades)
	{
		// Re-read from preferences rather than taken from Load, so a change between the two reads
		// would be picked up here.
		var mesesInatividade = ConfiguracoesAtividade.GetFromPreferences().MesesParaSeTornarInativo;

		// Encontra os IDs dos clientes que se tornaram inativos dentro do período selecionado
		var clientesQueSeInativaramNoPeriodo = clientesTiposAtividades
			.Where(x => x.TipoAtividade == eTipoAtividade.Inativo &&
						x.UltimaVenda.AddMonths(mesesInatividade) >= _virtualDatabase.DataInicialSelecionada &&
						x.UltimaVenda.AddMonths(mesesInatividade) <= _virtualDatabase.DataFinalSelecionada)
			.Select(x => x.ElementoID);

		// Busca os objetos completos dos clientes a partir de seus IDs
		var clientesPerdidos = clientesQueSeInativaramNoPeriodo
			.Join(_virtualDatabase.ClientesForaPeriodo,
				  clienteID => clienteID,
				  cliente => cliente.ID,
				  (clienteID, cliente) => cliente);

		// Deferred query; the Count in QuantidadeClientesPerdidosPeriodo runs it each time it is
		// read.
		return clientesPerdidos;
	}

	/// <summary>
	/// A recovered customer is one inactive in the earlier snapshot and, in the current list, of
	/// any status except Inativo. Membership in the current list already implies a sale on or after
	/// the selected start.
	/// </summary>
	private IEnumerable<ValraRen.VirtualDatabase.DataModel.Cliente> GetClientesRecuperadosPeriodo(List<ElementoTipoAtividade> clientesTiposPeriodoAtual, List<ElementoTipoAtividade> clientesTiposPeriodoAnterior)
	{
		// 1. Pega os IDs dos clientes que *estavam* inativos no período anterior
		var clientesInativosPeriodoAnteriorIds = clientesTiposPeriodoAnterior
			.Where(cliente => cliente.TipoAtividade == eTipoAtividade.Inativo)
			.Select(cliente => cliente.ElementoID);

		// 2. Faz o JOIN com os clientes do período atual
		var clientesRecuperados = clientesTiposPeriodoAtual
			.Join(clientesInativosPeriodoAnteriorIds,
				  tipoAtual => tipoAtual.ElementoID,  // ID do cliente no período ATUAL
				  tipoAnterior => tipoAnterior,       // ID do cliente INATIVO no período anterior
				  (tipoAtual, tipoAnterior) => new { tipoAtual, tipoAnterior })
			.Join(_virtualDatabase.ClientesForaPeriodo,
				  a => a.tipoAnterior,
				  cliente => cliente.ID,
				  (a, cliente) => new { a, cliente })
			// 3. O cliente recuperado é aquele que, no período atual, NÃO é mais inativo
			.Where(a => a.a.tipoAtual.TipoAtividade != eTipoAtividade.Inativo)
			.Select(a => a.cliente);

		// Deferred; enumerating it repeats both joins.
		return clientesRecuperados;
	}

	/// <summary>
	/// True when the database or its sales collection is null or empty; AtualizarDashboard then
	/// leaves all properties untouched.
	/// </summary>
	private bool SemResultado()
	{
		if (_virtualDatabase?.Vendas?.Any() != true) return true;
		return false;
	}

	/// <summary>
	/// Counts each of the five statuses separately; customers with any other status value are
	/// counted in none of them.
	/// </summary>
	private Dictionary<eTipoAtividade, int> GetTotalPorAtividade(List<ElementoTipoAtividade> clientesTiposAtividades)
	{
		return new Dictionary<eTipoAtividade, int>
		{
			[eTipoAtividade.Ativo] = clientesTiposAtividades.Count(x => x.TipoAtividade == eTipoAtividade.Ativo),
			[eTipoAtividade.Novo] = clientesTiposAtividades.Count(x => x.TipoAtividade == eTipoAtividade.Novo),
			[eTipoAtividade.Recuperado] = clientesTiposAtividades.Count(x => x.TipoAtividade == eTipoAtividade.Recuperado),
			[eTipoAtividade.QuaseInativo] = clientesTiposAtividades.Count(x => x.TipoAtividade == eTipoAtividade.QuaseInativo),
			[eTipoAtividade.Inativo] = clientesTiposAtividades.Count(x => x.TipoAtividade == eTipoAtividade.Inativo)
		};
	}

	/// <summary>
	/// Fills the doughnut data: the per-status dictionary, a caption per status with its share, and
	/// the single value of each status series.
	/// </summary>
	private void AtualizaGraficoAtividadeClientes(Dictionary<eTipoAtividade, int> totalPorAtividade)
	{
		if (totalPorAtividade == null || totalPorAtividade.Count == 0) return;

		// A fresh dictionary is built so the reference changes and its setter raises
		// PropertyChanged.
		QuantidadePorAtividade = new Dictionary<eTipoAtividade, int>
		{
			{ eTipoAtividade.Ativo, totalPorAtividade[eTipoAtividade.Ativo] },
			{ eTipoAtividade.Novo, totalPorAtividade[eTipoAtividade.Novo] },
			{ eTipoAtividade.Recuperado, totalPorAtividade[eTipoAtividade.Recuperado] },
			{ eTipoAtividade.QuaseInativo, totalPorAtividade[eTipoAtividade.QuaseInativo] },
			{ eTipoAtividade.Inativo, totalPorAtividade[eTipoAtividade.Inativo] }
		};

		// Sum of the five counts, used as the denominator for every share.
		var totalClientes = totalPorAtividade.Sum(x => x.Value);

		// Builds captions like "40 ativos (20.0%)" from 40 of 200; P1 follows the current culture,
		// so pt-BR renders "20,0%".
		string GetTitulo(eTipoAtividade tipoAtividade, string nomeSingular, string nomePlural)
		{
			var total = totalPorAtividade[tipoAtividade];
			// Converted to double first so the share is not cut to 0 by integer division.
			var percentual = (Convert.ToDouble(total) / totalClientes);

			return total == 1 ? $"1 {nomeSingular} ({percentual:P1})" : $"{total} {nomePlural} ({percentual:P1})";
		}

		TituloAtivos = GetTitulo(eTipoAtividade.Ativo, "ativo", "ativos");
		TituloNovos = GetTitulo(eTipoAtividade.Novo, "novo", "novos");
		TituloRecuperados = GetTitulo(eTipoAtividade.Recuperado, "recuperado", "recuperados");
		TituloQuaseInativos = GetTitulo(eTipoAtividade.QuaseInativo, "quase inativo", "quase inativos");
		TituloInativos = GetTitulo(eTipoAtividade.Inativo, "inativo", "inativos");

		// Writes into the existing ChartValues at index 0; ChartValues notifies LiveCharts itself,
		// so no property change is needed.
		ClientesAtivos[0] = totalPorAtividade[eTipoAtividade.Ativo];
		ClientesNovos[0] = totalPorAtividade[eTipoAtividade.Novo];
		ClientesRecuperados[0] = totalPorAtividade[eTipoAtividade.Recuperado];
		ClientesQuaseInativos[0] = totalPorAtividade[eTipoAtividade.QuaseInativo];
		ClientesInativos[0] = totalPorAtividade[eTipoAtividade.Inativo];
	}

	/// <summary>
	/// Share of non-inactive customers as a whole percentage: 200 customers with 50 inactive gives
	/// 150 / 200 × 100 = 75.
	/// </summary>
	private void AtualizaGraficoAtivacaoClientes(int quantidadeClientes, int quantidadeClientesInativos)
	{
		double total = Convert.ToDouble(quantidadeClientes - quantidadeClientesInativos);
		// Convert.ToInt32 rounds rather than truncates, so 74.6 becomes 75.
		TaxaAtivacaoClientes = Convert.ToInt32(total / quantidadeClientes * 100);
	}

	/// <summary>
	/// Moves the per-month churn computation off the calling thread and stores its average.
	/// </summary>
	private async Task AtualizaGraficoChurnRateClientesAsync(Dictionary<Periodo, List<ElementoTipoAtividade>> atividadePorPeriodo, CancellationToken ct)
	{
		double media = await Task.Run(() => CalcularMediaChurnRate(atividadePorPeriodo), ct);
		ChurnRateClientes = media;
	}

	/// <summary>
	/// Fills the three monthly series in parallel, then derives the averages, the net series, the
	/// axis settings and the parameters for the average-movement view, all of which read the series
	/// just filled.
	/// </summary>
	private async Task AtualizaGraficosHistoricos(List<ElementoTipoAtividade> clientesTiposAtividades, Dictionary<Periodo, List<ElementoTipoAtividade>> atividadePorPeriodo, List<AtividadeHistoricoEntidade> historico)
	{
		// One Mes per calendar month of the selected range, as produced by RangeMeses.
		var meses = _virtualDatabase.DataInicialSelecionada
			.RangeMeses(_virtualDatabase.DataFinalSelecionada)
			.ToList();
		// Labels are sorted while the series follow the order of meses; they line up only because
		// RangeMeses yields months in ascending order.
		var labelsMeses = meses.OrderBy(mes => mes).Select(mes => mes.ToString()).ToList();

		// Each task writes its own labels and series, so the three do not share collections.
		var tasks = new List<Task>
		{
			Task.Run(() => AtualizaGraficoClientesNovos(meses, labelsMeses, clientesTiposAtividades)),
			Task.Run(() => AtualizaGraficoClientesPerdidos(meses, labelsMeses, historico)),
			Task.Run(() => AtualizaGraficoClientesRecuperados(meses, labelsMeses, historico))
		};

		// Everything below reads the three series, so it must wait for all of them.
		await Task.WhenAll(tasks);

		// Averages come before the net chart but read the same series, so their order between
		// themselves is free.
		AtualizaMediaPorMes();
		AtualizaGraficoSaldoClientes(meses, labelsMeses);
		// Step and rotation are recomputed here because the net chart labels were just replaced.
		AtualizaGraficoStep();
		AtualizaGraficoRotateLabel();
		// Built last so it receives the filled series.
		AtualizaMovimentacaoMediaMesParams();
	}

	/// <summary>
	/// Each month's net is new + recovered − lost, taken by position; a missing position counts as
	/// 0. Example: 12 new, 3 recovered and 5 lost give 10. The captions name the customers as the
	/// Cliente type does; First throws if Tipos has no Cliente column.
	/// </summary>
	private void AtualizaGraficoSaldoClientes(List<Mes> meses, IEnumerable<string> labelsMeses)
	{
		// Must be set before AtualizaGraficoStep and AtualizaGraficoRotateLabel, which size
		// themselves from this label count.
		LabelsDatasSaldoClientes = labelsMeses.ToList();

		// The collection is cleared and refilled rather than replaced, so bindings keep the same
		// instance.
		SeriesSaldoClientes.Clear();
		SeriesSaldoClientes.AddRange(GetSaldoPorMes());

		IEnumerable<GraficoSaldoItem> GetSaldoPorMes()
		{
			// Looked up once per fill, and the same value is attached to every month item.
			var tipoDiferenca = _virtualDatabase.Tipos.First(x => x.TipoColuna == eTipo.Cliente);

			for (int i = 0; i < meses.Count; i++)
			{
				int clientesNovos = SeriesClientesNovos.Count > i ? Convert.ToInt32(SeriesClientesNovos[i].Quantidade) : 0;
				int clientesRecuperados = SeriesClientesRecuperados.Count > i ? Convert.ToInt32(SeriesClientesRecuperados[i].Quantidade) : 0;
				int clientesPerdidos = SeriesClientesPerdidos.Count > i ? Convert.ToInt32(SeriesClientesPerdidos[i].Quantidade) : 0;

				int saldoClientes = clientesNovos + clientesRecuperados - clientesPerdidos;

				yield return new GraficoSaldoItem(saldoClientes, meses[i], clientesNovos, clientesPerdidos, clientesRecuperados, tipoDiferenca);
			}
		}

		// Rebuilt on every fill, which reassigns the mapper binding each time.
		SaldoMapper = CriaSaldoMapper();
	}

	/// <summary>
	/// Colours each bar by sign: negative values use the AtividadeInativo brush and zero or
	/// positive values the AtividadeNovo brush. It needs a running WPF Application, and both
	/// resources must be SolidColorBrush or the cast throws.
	/// </summary>
	internal static CartesianMapper<GraficoSaldoItem> CriaSaldoMapper()
	{
		// FindResource throws when a key is missing.
		var corNegativa = (SolidColorBrush)Application.Current.FindResource("AtividadeInativo");
		var corPositiva = (SolidColorBrush)Application.Current.FindResource("AtividadeNovo");

		return Mappers.Xy<GraficoSaldoItem>()
			.X((value, index) => index)
			.Y((value, index) => value.Quantidade)
			.Fill((value, index) => value.Quantidade < 0 ? corNegativa : corPositiva);
	}

	/// <summary>
	/// Counts, per month, customers whose first sale falls in that month with both ends inclusive.
	/// Each item also carries a lazy list of the customers' names and first-sale days for
	/// drill-down.
	/// </summary>
	private void AtualizaGraficoClientesNovos(List<Mes> meses, IEnumerable<string> labelsMeses, List<ElementoTipoAtividade> clientesTiposAtividades)
	{
		LabelsDatasClientesNovos = labelsMeses.ToList();

		// Cleared before the new items are added, so a month never appears twice after repeated
		// loads.
		SeriesClientesNovos.Clear();
		SeriesClientesNovos.AddRange(GetSeriesPorMes());

		IEnumerable<GraficoItem> GetSeriesPorMes()
		{
			foreach (var mes in meses)
			{
				// Materialised per month so the drill-down lambda below captures a fixed list.
				var clientes = clientesTiposAtividades
					.Where(a => a.PrimeiraVenda >= mes.Inicial && a.PrimeiraVenda <= mes.Final)
					.ToList();

				int quantidade = clientes.Count;

				var descricao = quantidade == 1 ? "1 cliente aberto" : $"{quantidade} clientes abertos";

				yield return new GraficoItem(quantidade, descricao, mes, () =>
					clientes
						.Join(
							_virtualDatabase.TodosClientes,
							clienteAtividade => clienteAtividade.ElementoID,
							cliente => cliente.ID,
							(clienteAtividade, cliente) => new { clienteAtividade, cliente }
						)
						.OrderBy(a => a.clienteAtividade.PrimeiraVenda)
						.Select(a => new EntidadeData(a.cliente.Nome, a.cliente.ID, a.clienteAtividade.PrimeiraVenda))
				);
			}
		}
	}

	/// <summary>
	/// The lost series comes from the history entries marked Inativo, one bar per month of the
	/// range.
	/// </summary>
	private void AtualizaGraficoClientesPerdidos(List<Mes> meses, IEnumerable<string> labelsMeses, List<AtividadeHistoricoEntidade> historico)
	{
		LabelsDatasClientesPerdidos = labelsMeses.ToList();

		SeriesClientesPerdidos.Clear();
		// Set before the series is added, so the label rule is already in place when the points
		// arrive.
		MesesSemClientesPerdidos = CalcularMesesSemClientesPerdidos();
		SeriesClientesPerdidos.AddRange(GetClientesPorPeriodo(eTipoAtividade.Inativo, meses, historico));
	}

	/// <summary>
	/// Computes how many leading months of the chart fall too close to the start of the activity
	/// window to show lost customers. With Atividade_MesesInativo at 6 and RangeMeses counting 4
	/// months between the two month starts, the result is 6 − 4 + 1 = 3. Negative results become 0.
	/// </summary>
	private int CalcularMesesSemClientesPerdidos()
	{
		var inicioBaseAtividade = _virtualDatabase.PeriodoPermitido.Inicial.PrimeiroDiaDoMes();
		var inicioPeriodoSelecionado = _virtualDatabase.DataInicialSelecionada.PrimeiroDiaDoMes();

		// Both ends are moved to the first day of their month, so only whole months are counted.
		var quantidadeMesesAfastado = inicioBaseAtividade.RangeMeses(inicioPeriodoSelecionado).Count();
		// Reads Atividade_MesesInativo from preferences, not the MesesParaSeTornarInativo setting
		// used elsewhere.
		var mesesGrafico = Preferencias.GetPreferencias().Atividade_MesesInativo - quantidadeMesesAfastado + 1;

		return mesesGrafico >= 0 ? mesesGrafico : 0;
	}

	/// <summary>
	/// The recovered series comes from history entries marked Recuperado.
	/// </summary>
	private void AtualizaGraficoClientesRecuperados(List<Mes> meses, IEnumerable<string> labelsMeses, List<AtividadeHistoricoEntidade> historico)
	{
		LabelsDatasClientesRecuperados = labelsMeses.ToList();

		SeriesClientesRecuperados.Clear();
		// The +2 in the calculation minus 1 here gives the same count as the lost chart. When the
		// calculation clamps to 0, the result is −1, which hides no label.
		MesesSemClientesRecuperados = CalcularMesesSemClientesRecuperados() - 1;
		SeriesClientesRecuperados.AddRange(GetClientesPorPeriodo(eTipoAtividade.Recuperado, meses, historico));
	}

	/// <summary>
	/// Same as CalcularMesesSemClientesPerdidos with +2 instead of +1; with 6 and 4 it returns 4,
	/// which the caller reduces to 3.
	/// </summary>
	private int CalcularMesesSemClientesRecuperados()
	{
		var inicioBaseAtividade = _virtualDatabase.PeriodoPermitido.Inicial.PrimeiroDiaDoMes();
		var inicioPeriodoSelecionado = _virtualDatabase.DataInicialSelecionada.PrimeiroDiaDoMes();

		var quantidadeMesesAfastado = inicioBaseAtividade.RangeMeses(inicioPeriodoSelecionado).Count();
		var mesesGrafico = Preferencias.GetPreferencias().Atividade_MesesInativo - quantidadeMesesAfastado + 2;

		return mesesGrafico >= 0 ? mesesGrafico : 0;
	}

	/// <summary>
	/// Turns series totals into per-month rates over the selected day span and builds the signed
	/// captions and the net value.
	/// </summary>
	private void AtualizaMediaPorMes()
	{
		// Day count as defined by DiasAte; it is the divisor of every average below.
		var quantidadeDias = _virtualDatabase.DataInicialSelecionada.DiasAte(_virtualDatabase.DataFinalSelecionada);

		var mediaNovos = GetMediaPorMes(SeriesClientesNovos, quantidadeDias);
		var mediaPerdidos = GetMediaPorMes(SeriesClientesPerdidos, quantidadeDias);
		var mediaRecuperados = GetMediaPorMes(SeriesClientesRecuperados, quantidadeDias);

		var saldo = mediaNovos + mediaRecuperados - mediaPerdidos;

		ClientesAbertosPorMesDescricao = $"+ {mediaNovos:N1} por mês";
		ClientesPerdidosPorMesDescricao = $"- {mediaPerdidos:N1} por mês";
		ClientesRecuperadosPorMesDescricao = $"+ {mediaRecuperados:N1} por mês";
		// Negative values get no plus sign, since N1 already shows the minus; note the space
		// before the number in both cases.
		SaldoPorMesDescricao = $"{(saldo < 0 ? "" : "+")} {saldo:N1} por mês";

		SaldoPorMes = saldo;
	}

	/// <summary>
	/// Scales the daily rate to a month of 30.42 days: 15 customers over 90 days gives 15 / 90 ×
	/// 30.42 ≈ 5.1 per month.
	/// </summary>
	private double GetMediaPorMes(IEnumerable<GraficoItem> series, int quantidadeDiasSelecionados)
	{
		return (Convert.ToDouble(series.Sum(x => x.Quantidade)) / quantidadeDiasSelecionados) * 30.42;
	}

	/// <summary>
	/// One period per month of the selected range, each classified with the current activity
	/// settings; used only by the churn rate.
	/// </summary>
	private Dictionary<Periodo, List<ElementoTipoAtividade>> GetAtividadePorPeriodo()
	{
		// ToList<Periodo> relies on each Mes being usable as a Periodo.
		var periodos = _virtualDatabase.DataInicialSelecionada.RangeMeses(_virtualDatabase.DataFinalSelecionada);

		return AtividadeService.GetAtividadePorPeriodo(_virtualDatabase, new ValraRen.Model.Elemento.Cliente(_virtualDatabase), periodos.ToList<Periodo>(), ConfiguracoesAtividade.GetFromPreferences());
	}

	/// <summary>
	/// Iterator method: nothing, including the null check, runs until AddRange enumerates it. It
	/// yields exactly one item per month in meses, in that order, filling absent months with a zero
	/// item.
	/// </summary>
	private IEnumerable<GraficoItem> GetClientesPorPeriodo(eTipoAtividade tipoAtividade, List<Mes> meses, List<AtividadeHistoricoEntidade> historico)
	{
		// Because of the yield, this throws at enumeration time, not when the method is called.
		if (meses == null)
			throw new Exception("meses");

		// Busca e prepara os dados do gráfico, agrupando por mês e quantidade
		IEnumerable<GraficoItem> clientesPorPeriodo = historico
			.Where(x => x.TipoAtividade == tipoAtividade)
			.GroupBy(historicoAtividade => new Mes(historicoAtividade.Data.Month, historicoAtividade.Data.Year), historicoAtividade => new
			{
				historicoAtividade.Data,
				historicoAtividade.EntidadeID
			})
			.Select(g => new { g, quantidade = g.Count() })
			.Select(a => new { a, legenda = a.quantidade == 1 ? "1 cliente" : $"{a.quantidade} clientes" })
			.Select(a => new GraficoItem(a.a.quantidade, a.legenda, a.a.g.Key, () =>
			{
				// Details are built on demand from the full history, filtered again by status and
				// the month's inclusive bounds and ordered by date.
				return historico
					.Join(_virtualDatabase.ClientesForaPeriodo,
						  clienteHistorico => clienteHistorico.EntidadeID,
						  cliente => cliente.ID,
						  (clienteHistorico, cliente) => new
						  {
							  clienteHistorico,
							  cliente
						  })
					.Where(x => x.clienteHistorico.TipoAtividade == tipoAtividade &&
								x.clienteHistorico.Data >= a.a.g.Key.Inicial && x.clienteHistorico.Data <= a.a.g.Key.Final)
					.OrderBy(x => x.clienteHistorico.Data)
					.Select(x => new EntidadeData(x.cliente.Nome, x.cliente.ID, x.clienteHistorico.Data));
			}));

		// Garante que o gráfico exibirá todos os meses do período. Se faltar algum mês, preenche com 0
		foreach (var mes in meses)
		{
			// clientesPorPeriodo is deferred, so each lookup re-runs the filter and grouping over
			// historico. The match relies on Mes equality between a month built from Month and
			// Year and one from RangeMeses.
			var item = clientesPorPeriodo.FirstOrDefault(x => x.Periodo.Equals(mes));
			// Months absent from the history get a zero bar with an empty detail list; history
			// months outside the range are never yielded.
			item ??= new GraficoItem(0, "Nenhum cliente", mes, () => new List<EntidadeData>());
			yield return item;
		}
	}

	/// <summary>
	/// Passes the selected range and the three monthly series to the average-movement view; called
	/// after the series are filled.
	/// </summary>
	private void AtualizaMovimentacaoMediaMesParams()
	{
		MovimentacaoMediaMesParams = new MovimentacaoMediaMesParams
		{
			DataInicialSelecionada = _virtualDatabase.DataInicialSelecionada,
			DataFinalSelecionada = _virtualDatabase.DataFinalSelecionada,
			SeriesClientesNovos = SeriesClientesNovos,
			SeriesClientesPerdidos = SeriesClientesPerdidos,
			SeriesClientesRecuperados = SeriesClientesRecuperados
		};
	}

	/// <summary>
	/// Churn per month is the number of customers who turned inactive that month, divided by those
	/// not inactive in the reference list, averaged over months and scaled to a percentage. For
	/// example, 10 of 200 gives 5%.
	/// </summary>
	private double CalcularMediaChurnRate(Dictionary<Periodo, List<ElementoTipoAtividade>> atividadePorPeriodo)
	{
		var configuracoesAtividade = ConfiguracoesAtividade.GetFromPreferences();

		// trabalhar com PLINQ numa coleção que sempre será menor ao longo dos meses vai onerar o processamento
		var clientesNaoInativosMesAnterior = AtividadeService
			.GetAtividadeNaData(
				new ValraRen.Model.Elemento.Cliente(_virtualDatabase),
				_virtualDatabase.DataFinalSelecionada,
				_virtualDatabase.PeriodoSelecionado,
				_virtualDatabase.PeriodoPermitido, configuracoesAtividade,
				Preferencias.GetPreferencias().DesconsiderarDevolucoes
			)
			.Where(x => x.TipoAtividade != eTipoAtividade.Inativo)
			.Select(x => x.ElementoID)
			.ToList();

		// The lambda replaces the reference list as it goes, so the results are right only when
		// the sequence is enumerated once and the dictionary yields months in ascending order.
		var churnRates = atividadePorPeriodo.Select(periodo =>
		{
			// Despite its name, the list holds every customer classified for that month, whatever
			// their status.
			var clientesAtivos = periodo.Value;

			// 1. Identifica os clientes que ACABARAM de se tornar inativos neste mês
			var clientesQueAcabaramDeSeInativar = clientesAtivos
				.Where(c => c.TipoAtividade == eTipoAtividade.Inativo)
				.Where(c => clientesNaoInativosMesAnterior.Contains(c.ElementoID));

			// 2. Calcula a taxa: (clientes que se tornaram inativos) / (total de clientes que estavam ativos no mês anterior)
			double churnRate = clientesNaoInativosMesAnterior.Count == 0
				? 0
				: Convert.ToDouble(clientesQueAcabaramDeSeInativar.Count()) / clientesNaoInativosMesAnterior.Count;

			// 3. Para o próximo ciclo, a lista de referência são os clientes que ESTAVAM ativos neste mês
			clientesNaoInativosMesAnterior = clientesAtivos
				.Where(c => c.TipoAtividade != eTipoAtividade.Inativo)
				.Select(c => c.ElementoID)
				.ToList();

			// The month is kept alongside the rate, but only the rate is used below.
			return new { Mes = (Mes)periodo.Key, ChurnRate = churnRate };
		});

		// The single enumeration here performs all the per-month steps; a result of 0.05 becomes
		// 5.
		return churnRates
			.Select(c => c.ChurnRate)
			.Average() * 100;
	}

	/// <summary>
	/// CallerMemberName fills in the calling property's name, so setters call this with no
	/// argument.
	/// </summary>
	protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
	{
		PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
	}
}
