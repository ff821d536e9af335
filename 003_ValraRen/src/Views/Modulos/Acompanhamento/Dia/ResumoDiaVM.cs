/*
 * Drives a day-by-day sales summary screen: it holds the selected day and a comparison day,
 * filters the database's sales and product lines for both, and publishes the totals, indicators,
 * client breakdowns and option objects that the screen's blocks bind to. The selected day is kept
 * as both a DateOnly and a DateTime, and each setter syncs the other. Changing the day or the
 * comparison type recomputes the comparison day and reloads, but only after the first load has set
 * TelaCarregada. LoadData must run first; it picks the last sales day and the saved comparison
 * type, then calls LoadDiaAsync. Each LoadDiaAsync run replaces a shared CancellationTokenSource
 * so an older run stops at its next cancellation check, and its parallel branches each write their
 * own properties.
 */
using PopupSelecao = ValraRen.Views.Controls.PopupSelecao;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Input;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Modulos.Acompanhamento.Controls.MapaVendas;
using Cyreren.Helpers.Datas;
using Cyreren.Helpers.Extensions;
using Command = ValraRen.Helpers.Command;

namespace ValraRen.Views.Modulos.Acompanhamento.Dia;

using LiveChartsCore;
using LiveChartsCore.SkiaSharpView;
using LiveChartsCore.SkiaSharpView.Painting;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Storages;
using ValraRen.Views.Modulos.Acompanhamento.Dia.Blocos.MaioresProdutos;
using ValraRen.Views.Modulos.Acompanhamento.Dia.Blocos.Metas;
using ValraRen.Views.Modulos.Acompanhamento.Dia.Blocos.Novidades;
using ValraRen.Views.Modulos.Acompanhamento.Dia.Blocos.PrincipaisIndicadores;
using ValraRen.Views.Modulos.Acompanhamento.Dia.Blocos.Valor;
using ValraRen.Views.Modulos.Acompanhamento.Dia.TipoComparacao;
using ValraRen.VirtualDatabase.Model;
using Serilog;
using SkiaSharp;
using ElementoFactory = ValraRen.Model.Elemento.ElementoFactory;
using eCategoriaElemento = ValraRen.Model.Elemento.eCategoriaElemento;
using eTipoSelecao = ValraRen.Views.Controls.PopupSelecao.eTipoSelecao;

public partial class ResumoDiaVM : INotifyPropertyChanged
{
    #region Readonly

    /// <summary>
    /// Single source for every query here: sales, product lines, clients, allowed and selected
    /// periods. Each load filters from it rather than keeping its own copies, except the last day's
    /// sales in _vendasDoDia.
    /// </summary>
    private readonly Database _virtualDatabase;

    public Database VirtualDatabase => _virtualDatabase;
    public Usuario? Usuario { get; init => SetProperty(ref field, value); }
    public string? Token { get; init => SetProperty(ref field, value); }

    #endregion

    // Properties



    public bool ValorVisivel { get; set => SetProperty(ref field, value); }

    /// <summary>
    /// True while LoadDiaAsync runs. The finally block in LoadDiaAsync clears it whether the run
    /// finished, was cancelled or failed.
    /// </summary>
    public bool Carregando { get; private set => SetProperty(ref field, value); }
    /// <summary>
    /// Custom setter instead of SetProperty because several derived members (navigation flags, day
    /// descriptions, the two commands) read Data and must be re-notified. OnDataChanged runs after
    /// the field is stored and before Data's own notification, so it already sees the new value.
    /// </summary>
    public DateOnly? Data
    {
        get;
        set
        {
            if (EqualityComparer<DateOnly?>.Default.Equals(field, value)) return;

            field = value;
            OnPropertyChanged(nameof(PossuiDataAnterior));
            OnPropertyChanged(nameof(PossuiProximaData));
            OnPropertyChanged(nameof(DescricaoDiaImportado));
            OnPropertyChanged(nameof(NomeDiaSemana));
            OnPropertyChanged(nameof(IrParaDataAnterior));
            OnPropertyChanged(nameof(IrParaProximaData));
            OnDataChanged();
            OnPropertyChanged();
        }
    }
    public DateOnly? DataAnterior { get; set => SetProperty(ref field, value); }
    /// <summary>
    /// Runs synchronously up to its first await, so during LoadData it only syncs DataControle and
    /// returns because TelaCarregada is still false. After the first load it recomputes
    /// DataAnterior and reloads the whole day.
    /// </summary>
    public async void OnDataChanged()
    {
        if (Data is null) return;
        // Comparing first stops the two setters from calling each other forever: setting
        // DataControle calls OnDataControleChanged, which finds it equal to Data and leaves Data
        // alone.
        if (DataControle != Data!.Value.ToDateTime(TimeOnly.MinValue))
            DataControle = Data!.Value.ToDateTime(TimeOnly.MinValue);
        if (!TelaCarregada) return;

        AtualizaDataAnterior();
        // DataAnterior is null when the comparison type finds no earlier day inside the allowed
        // period. Nothing reloads then, and the previous figures stay on screen.
        if (DataAnterior is null) return;

        await LoadDiaAsync(Data.Value, DataAnterior!.Value);
    }

    public DateOnly PrimeiroDiaComVendas => _virtualDatabase.PeriodoPermitido.Inicial;
    public DateOnly UltimoDiaComVendas => _virtualDatabase.PeriodoPermitido.Final;
    /// <summary>
    /// With a null Data the lifted comparison yields false, so both navigation flags are off until
    /// a day is set.
    /// </summary>
    public bool PossuiDataAnterior => Data > PrimeiroDiaComVendas;
    public bool PossuiProximaData => Data < UltimoDiaComVendas;
    public bool VersaoDemonstracao { get; private set => SetProperty(ref field, value); }

    /// <summary>
    /// Default formatter uses N2 with the current culture, so 1234.5 becomes "R$ 1.234,50" under a
    /// culture with dot grouping and a comma decimal, and "R$ 1,234.50" under one with comma
    /// grouping.
    /// </summary>
    public Func<double, string> FormatDinheiro
    {
        get;
        set => SetProperty(ref field, value);
    } = valor => $"R$ {valor:N2}";

    public bool MapaVisivel { get; set => SetProperty(ref field, value); }

    /// <summary>
    /// Set to true by CarregaIndicadoresDoDia; nothing in this class sets it back to false.
    /// </summary>
    public bool IndicadoresDoDiaCarregados { get; set => SetProperty(ref field, value); }

    /// <summary>
    /// These three lists are filled by CarregaKpis on worker threads and then copied into
    /// NovidadesOptions.
    /// </summary>
    public List<Cliente> ClientesNovos { get; set => SetProperty(ref field, value); }
    public List<Cliente> ClientesRecuperados { get; set => SetProperty(ref field, value); }
    public List<Cliente> ClientesInativos { get; set => SetProperty(ref field, value); }

    /// <summary>
    /// Each load builds new option objects instead of changing the old ones, so the reference
    /// changes and SetProperty always raises a notification for the bound block.
    /// </summary>
    public ValorOptions? ValorOptions { get; private set => SetProperty(ref field, value); }
    public NovidadesOptions? NovidadesOptions { get; private set => SetProperty(ref field, value); }
    public PrincipaisIndicadoresOptions? PrincipaisIndicadoresOptions { get; private set => SetProperty(ref field, value); }
    public MetasOptions? MetasOptions { get; private set => SetProperty(ref field, value); }
    public MaioresProdutosOptions? MaioresProdutosOptions { get; private set => SetProperty(ref field, value); }
    public MapaVendasOptions? MapaVendasOptions { get; private set => SetProperty(ref field, value); }

    /// <summary>
    /// DateTime versions of the allowed bounds, at midnight, for controls that work with DateTime
    /// rather than DateOnly.
    /// </summary>
    public DateTime PeriodoDiaComVendasControle => PrimeiroDiaComVendas.ToDateTime(TimeOnly.MinValue);
    public DateTime UltimoDiaComVendasControle => UltimoDiaComVendas.ToDateTime(TimeOnly.MinValue);
    /// <summary>
    /// DateTime twin of Data at midnight. The setter calls OnDataControleChanged before raising its
    /// own notification so Data is already in step when bindings read it.
    /// </summary>
    public DateTime DataControle
    {
        get;
        set
        {
            if (DateTime.Equals(field, value)) return;

            field = value;
            OnDataControleChanged();
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Writes back to Data only when Data is empty or the two values differ. That check ends the
    /// round trip that starts in OnDataChanged.
    /// </summary>
    public void OnDataControleChanged()
    {
        if (!Data.HasValue || DataControle != Data!.Value.ToDateTime(TimeOnly.MinValue))
        {
            Data = DataControle.ToDateOnly();
        }
    }

    public bool TelaGrande
    {
        get;
        set => SetProperty(ref field, value);
    }

    /// <summary>
    /// Gate for the change handlers: until the first LoadDiaAsync reaches its finally block, a
    /// change to the day or the comparison type only updates dates and does not start a load.
    /// </summary>
    public bool TelaCarregada { get; private set => SetProperty(ref field, value); } = false;
    public bool PossuiVendas { get; private set => SetProperty(ref field, value); }
    /// <summary>
    /// Empty text when no day is selected; otherwise uses the date helper extensions.
    /// </summary>
    public string DescricaoDiaImportado => Data?.GetDescricaoDia() ?? "";
    public string NomeDiaSemana => Data?.GetNomeDiaDaSemana() ?? "";

    /// <summary>
    /// Filled once from the comparison factory; AtualizaDescricoesTiposComparacoes later rewrites
    /// each item's DataFormatada in place.
    /// </summary>
    public ObservableCollection<TipoComparacaoDiaItem> TiposComparacoes
    {
        get;
        init => SetProperty(ref field, value);
    } = new(GetTiposComparacoes());

    /// <summary>
    /// Custom setter so OnTipoComparacaoDiaChanged runs on every real change, before the property
    /// notification.
    /// </summary>
    public TipoComparacaoDiaItem TipoComparacaoDia
    {
        get;
        set
        {
            if (EqualityComparer<TipoComparacaoDiaItem?>.Default.Equals(field, value)) return;

            field = value;
            OnTipoComparacaoDiaChanged();
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// On the first selection made by LoadData, TelaCarregada is false, so the handler sets
    /// DataAnterior and returns before loading or saving the preference. Later selections reload
    /// the day and then store the choice.
    /// </summary>
    public async void OnTipoComparacaoDiaChanged()
    {
        try
        {
            if (TipoComparacaoDia == null) return;
            if (!Data.HasValue) return;

            AtualizaDataAnterior();

            if (DataAnterior is null) return;
            if (!TelaCarregada) return;

            // The preference is saved only after the load succeeds; a failing load jumps to the
            // catch and nothing is saved.
            await LoadDiaAsync(Data!.Value, DataAnterior!.Value);

            var preferencias = Preferencias.GetPreferencias();
            preferencias.ResumoDia_TipoComparacao = TipoComparacaoDia.TipoComparacao;
            preferencias.Salvar();
        }
        catch (Exception e)
        {
            // Catches errors that LoadDiaAsync rethrows and errors from the preference store.
            // Cancellations are handled inside LoadDiaAsync and never reach this block.
            MessageBox.Show("Ocorreu um problema ao carregar o Resumo do Dia. Por favor, tente novamente.",
                "Erro ao abrir",
                MessageBoxButton.OK,
                MessageBoxImage.Error);

            Log.Error(e, "[Resumo do dia]: Erro");
        }
    }
        
    /// <summary>
    /// Banner title and text are set by CarregaConteudoBannerDemonstracao: a random pair in the
    /// demo session, empty strings otherwise.
    /// </summary>
    public string TituloBanner
    {
        get;
        private set => SetProperty(ref field, value);
    }

    public string TextoBanner
    {
        get;
        private set => SetProperty(ref field, value);
    }

    /// <summary>
    /// Turned on by CarregaBannerCelular; nothing in this class turns it off.
    /// </summary>
    public bool AvisoCelularVisivel
    {
        get;
        set => SetProperty(ref field, value);
    }

    /// <summary>
    /// ValorTotal and ValorAnterior are sums of the product-line Valor for the day and the
    /// comparison day. EvolucaoSemana is what CalculadoraKPI.Evolucao derives from the two.
    /// </summary>
    public decimal ValorTotal { get; private set => SetProperty(ref field, value); }
    public decimal ValorAnterior { get; private set => SetProperty(ref field, value); }
    public float EvolucaoSemana { get; private set => SetProperty(ref field, value); }
    public bool BordaSuperiorVisivel { get; set => SetProperty(ref field, value); }


    /// <summary>
    /// The subset of IndicadoresDoDia with the six types chosen in CarregaIndicadoresDoDia, in the
    /// same order.
    /// </summary>
    public List<Indicador> PrincipaisIndicadoresDoDia { get; private set => SetProperty(ref field, value); }
    public List<Indicador> IndicadoresDoDia { get; private set => SetProperty(ref field, value); }
    public List<PedidoItemRanking> MaioresPedidos { get; set => SetProperty(ref field, value); }

    /// <summary>
    /// Two pie series, new then recurrent, created once in IniciaGraficos. Later loads rename them
    /// and change their values, but never replace the array.
    /// </summary>
    public ISeries[] SeriesClientesAtendidos { get; private set => SetProperty(ref field, value); }
    public string GraficoClientesNovosDescricao { get; private set => SetProperty(ref field, value); }
    public string GraficoClientesJaCompraramDescricao { get; private set => SetProperty(ref field, value); }
    /// <summary>
    /// Both are fractions between 0 and 1 that add up to 1. They are computed in
    /// CarregaGraficoClientes.
    /// </summary>
    public float GraficoClientesPercentualNovos { get; private set => SetProperty(ref field, value); }
    public float GraficoClientesPercentualJaCompraram { get; private set => SetProperty(ref field, value); }

    public List<Cliente> GraficoClientesJaCompraram { get; private set => SetProperty(ref field, value); }

    public bool GraficoBotaoNovosHabilitado { get; private set => SetProperty(ref field, value); }
    public bool GraficoBotaoRecorretesHabilitado { get; private set => SetProperty(ref field, value); }



    /// <summary>
    /// Custom setter so PossuiClientesAbertos, which is derived from this list, is re-notified with
    /// it.
    /// </summary>
    public List<ClienteAberto>? ClientesAbertos
    {
        get;
        set
        {
            if (EqualityComparer<List<ClienteAberto>?>.Default.Equals(field, value)) return;

            field = value;
            OnPropertyChanged(nameof(PossuiClientesAbertos));
            OnPropertyChanged();
        }
    }
    public DescricaoClientesAbertos DescricaoClientesAbertosText { get; set => SetProperty(ref field, value); }
    /// <summary>
    /// True only for a non-null list with at least one item.
    /// </summary>
    public bool PossuiClientesAbertos => ClientesAbertos is { Count: > 0 };

    #region Events

    public event PropertyChangedEventHandler? PropertyChanged;
    public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;

    #endregion

    #region Private fields

    /// <summary>
    /// Replaced at the start of each LoadDiaAsync after the old source is cancelled. Local
    /// functions of a run capture that run's token, not this field.
    /// </summary>
    private CancellationTokenSource _cts = new();
    /// <summary>
    /// Holds the sales of the last loaded day so the parameterless LoadMapa can build the map later
    /// without filtering again.
    /// </summary>
    private List<Venda> _vendasDoDia = new();

    /// <summary>
    /// Each collection holds one element that the pie series reads. CarregaGraficoClientes
    /// overwrites index 0, and the chart updates through the collection's change events.
    /// </summary>
    private readonly ObservableCollection<int> _seriesClientesNovos = new() { 0 };
    private readonly ObservableCollection<int> _seriesClientesRecorrentes = new() { 0 };

    #endregion

    #region Construtor

    /// <summary>
    /// The database must be stored before CarregaPermissoes, which reads PossuiValor from it.
    /// </summary>
    public ResumoDiaVM(Database virtualDatabase)
    {
        _virtualDatabase = virtualDatabase;
        VersaoDemonstracao = SessionSettings.EhDemonstracao;
        CarregaPermissoes();
        IniciaGraficos();
    }

    /// <summary>
    /// Order matters: Data is set first, then the comparison type, whose handler derives
    /// DataAnterior from Data. Only then can the day load.
    /// </summary>
    public async Task LoadData()
    {
        CarregaConteudoBannerDemonstracao();
        CarregaBannerCelular();
        // Throws if the database has no sales, because GetUltimoDiaVendas takes a Max over an
        // empty sequence.
        Data = GetUltimoDiaVendas();
        SelecionaTipoComparacaoInicial();

        if (!DataAnterior.HasValue || !Data.HasValue)
            return;

        // Explicit load, since both change handlers skipped loading while TelaCarregada was false.
        await LoadDiaAsync(Data.Value, DataAnterior.Value);
    }

    /// <summary>
    /// Reloads the current day and comparison day; does nothing if either one is missing.
    /// </summary>
    public async Task AtualizaData()
    {
        if (!Data.HasValue || !DataAnterior.HasValue)
            return;

        await LoadDiaAsync(Data.Value, DataAnterior.Value);
    }

    #endregion

    #region Métodos Privados

    /// <summary>
    /// Shows the phone notice only for a logged-in, non-demo session while the stored
    /// BannerAviso_Versao_Oculta preference is below 63.
    /// </summary>
    private void CarregaBannerCelular()
    {
        if (SessionSettings.EhDemonstracao) return;
        if (SessionSettings.Usuario is null) return;
        if (Preferencias.GetPreferencias().BannerAviso_Versao_Oculta >= 63) return;
        AvisoCelularVisivel = true;
    }

    private void CarregaConteudoBannerDemonstracao()
    {
        if (!SessionSettings.EhDemonstracao)
        {
            TituloBanner = "";
            TextoBanner = "";
            return;
        }

        // Picks one of the fixed title and message pairs at random.
        var (titulo, mensagem) = FrasesDemonstracao();

        TituloBanner = titulo;
        TextoBanner = mensagem;
    }

    /// <summary>
    /// Falls back to the first comparison type when the saved value matches none of them; First
    /// throws if the list is empty.
    /// </summary>
    private void SelecionaTipoComparacaoInicial()
    {
        var tipoComparacaoPreferencias = Preferencias.GetPreferencias().ResumoDia_TipoComparacao;
        TipoComparacaoDia = TiposComparacoes.FirstOrDefault(x => x.TipoComparacao == tipoComparacaoPreferencias)
                         ?? TiposComparacoes.First();
    }

    private void CarregaPermissoes()
    {
        ValorVisivel = _virtualDatabase.PossuiValor;
    }

    #region Iniciação de Gráficos

    void IniciaGraficos()
    {
        void IniciaGraficoClientesAtendidos()
        {
            // The series use the two collections as their Values, so they can be updated without
            // rebuilding the series. The first fill comes from an application resource, and
            // FindResource throws if that key is missing.
            SeriesClientesAtendidos =
            [
                new PieSeries<int>
                {
                    Name = "Novos",
                    Values = _seriesClientesNovos,
                    Pushout = 10,
                    HoverPushout = 15,
                    Fill = new SolidColorPaint(SKColor.Parse(Application.Current.FindResource("AtividadeNovo")!.ToString()!))
                },
                new PieSeries<int>
                {
                    Name = "Recorrentes",
                    Values = _seriesClientesRecorrentes,
                    HoverPushout = 0,
                    Fill = new SolidColorPaint(SKColor.Parse("#b8ddf5"))
                }
            ];
        }


        IniciaGraficoClientesAtendidos();
    }

    #endregion

    /// <summary>
    /// CorGrafico parses the application resource again on every access instead of caching the
    /// color.
    /// </summary>
    private readonly struct Configuracoes
    {
        public static SKColor CorGrafico => SKColor.Parse(Application.Current.FindResource("CorPadrao")!.ToString());
    }

    /// <summary>
    /// Works in stages: filter the day's and comparison day's sales and product lines, run
    /// independent calculations in parallel, then build the block options from their results. A
    /// token check follows each stage, so a newer call can stop this one between stages.
    /// </summary>
    private async Task LoadDiaAsync(DateOnly dia, DateOnly dataAnterior)
    {
        Carregando = true;

        Log.Information("[Resumo do dia]: Carregando...");

        // Cancelling before the source is replaced signals any run still in progress. That run
        // then throws at its next ThrowIfCancellationRequested and ends in the
        // OperationCanceledException handler.
        _cts.Cancel();

        _cts = new CancellationTokenSource();
        var token = _cts.Token;

        try
        {
            _vendasDoDia = _virtualDatabase.VendasForaPeriodo.Where(x => x.Emissao == dia).ToList();
            token.ThrowIfCancellationRequested();

            PossuiVendas = _vendasDoDia.Count != 0;


            // Inner join that keeps only product lines whose VendaID matches one of the day's
            // sales; the result is the product lines themselves.
            var vendasProdutoDoDia = _virtualDatabase.VendasProdutoForaPeriodo
                                                        .Join(_vendasDoDia, vendaProduto => vendaProduto.VendaID, venda => venda.ID,
                                                                        (vendaProduto, venda) => vendaProduto)
                                                        .ToList();

            token.ThrowIfCancellationRequested();

            var vendasDiaAnterior = _virtualDatabase.VendasForaPeriodo.Where(x => x.Emissao == dataAnterior).ToList();
            token.ThrowIfCancellationRequested();

            var vendasProdutosDiaAnterior = _virtualDatabase.VendasProdutoForaPeriodo
                                                        .Join(vendasDiaAnterior, vendaProduto => vendaProduto.VendaID, venda => venda.ID,
                                                                        (vendaProduto, venda) => vendaProduto)
                                                        .ToList();

            token.ThrowIfCancellationRequested();


            // Refreshes the date shown beside each comparison option for the newly loaded day.
            AtualizaDescricoesTiposComparacoes(dia);

            // Started without an await so the same task can be awaited both by WhenAll and by the
            // chart branch.
            var kpis = CarregaKpis(dia, _vendasDoDia, vendasProdutoDoDia);
            // Every branch writes different properties, so they can run in any order, except the
            // chart branch, which waits for the KPI task.
            await Task.WhenAll(
                kpis,
                Task.Run(() =>
                    {
                        token.ThrowIfCancellationRequested();
                        ValorTotal = vendasProdutoDoDia.Sum(vp => vp.Valor);
                        ValorAnterior = vendasProdutosDiaAnterior.Sum(vp => vp.Valor);
                        EvolucaoSemana = CalculadoraKPI.Evolucao(ValorTotal, ValorAnterior);
                    },
                    token),
                Task.Run(
                    () =>
                    {
                        CarregaIndicadoresDoDia(dia, _vendasDoDia, vendasProdutoDoDia, vendasDiaAnterior,
                            vendasProdutosDiaAnterior);
                    }, token),
                Task.Run(() => { CarregaMaioresPedidos(_vendasDoDia, vendasProdutoDoDia); }, token),
                Task.Run(async () =>
                    {
                        // CarregaGraficoClientes reads ClientesNovos, which CarregaKpis sets, so
                        // the chart branch must wait for it.
                        await kpis;
                        CarregaGraficoClientes(_vendasDoDia);
                    },
                    token),
                Task.Run(() =>
                    {
                        CarregaClientesAbertos(_vendasDoDia);
                    },
                    token)
            );

            // Checked once more after all branches, so a cancelled run does not publish option
            // objects for a day that is no longer selected.
            token.ThrowIfCancellationRequested();

            // Built only after the parallel work, so each block gets the values computed in this
            // run.
            ValorOptions = new ValorOptions
            {
                ValorTotal = ValorTotal,
                EvolucaoSemana = EvolucaoSemana,
                DataAnterior = DataAnterior,
                ValorAnterior = ValorAnterior,
                VirtualDatabase = _virtualDatabase,
                Dia = dia
            };

            PrincipaisIndicadoresOptions = new PrincipaisIndicadoresOptions
            {
                Indicadores = PrincipaisIndicadoresDoDia,
                Dia = dia,
                Database = _virtualDatabase
            };

            MetasOptions = new MetasOptions
            {
                Dia = dia,
                Database = _virtualDatabase
            };

            MaioresProdutosOptions = new MaioresProdutosOptions
            {
                Database = _virtualDatabase,
                VendasProdutosDia = vendasProdutoDoDia,
                Data = dia
            };

            // The map is built only when it is visible. Otherwise the public LoadMapa builds it
            // later from _vendasDoDia.
            if (MapaVisivel)
                LoadMapa(dia, _vendasDoDia);

            Carregando = false;
            TelaCarregada = true;

            token.ThrowIfCancellationRequested();

            Log.Information("[Resumo do dia]: Carregando...");
        }
        catch (OperationCanceledException)
        {
            // A cancelled run ends quietly. A Task.Run whose token was already cancelled fails
            // with TaskCanceledException, which derives from OperationCanceledException and also
            // lands here.
            Log.Information("[Resumo do dia]: Operação cancelada");
        }
        catch (Exception ex)
        {
            // Other errors are logged and rethrown; OnTipoComparacaoDiaChanged catches them and
            // shows a message.
            Log.Error(ex, "[Resumo do dia]: Erro");
            throw;
        }
        finally
        {
            // Runs after success, cancellation or error alike, so the loading flag is cleared and
            // the change handlers are enabled after the first attempt.
            Carregando = false;
            TelaCarregada = true;
        }

        #region Carregar Dados

        // Scans every sale in VendasForaPeriodo for each client it is asked about. It captures dia
        // from LoadDiaAsync, so "before" means before the loaded day.
        bool PossuiVendasAntesDa(int cliente) =>
            _virtualDatabase.VendasForaPeriodo.Any(venda => venda.ClienteID == cliente && venda.Emissao < dia);

        // Lists clients whose first purchase falls on this day (no earlier sale), with their
        // representatives, total value and city, largest value first.
        void CarregaClientesAbertos(List<Venda> vendasUltimoDia)
        {
            var clientesNovosSelectionados = vendasUltimoDia.Select(x => x.ClienteID).Distinct()
                .Where(clienteID => !PossuiVendasAntesDa(clienteID));

            // Every join is an inner join, so a client with no matching city, state or
            // representative is dropped. The sale join has no date filter, so ValorInicial adds up
            // every product line of that client in VendasForaPeriodo.
            var clientesAbertos =
            (
                from clienteNovoID in clientesNovosSelectionados
                join cliente in _virtualDatabase.ClientesForaPeriodo on clienteNovoID equals cliente.ID
                join venda in _virtualDatabase.VendasForaPeriodo on clienteNovoID equals venda.ClienteID
                join vendaProduto in _virtualDatabase.VendasProdutoForaPeriodo on venda.ID equals vendaProduto.VendaID
                join representante in _virtualDatabase.RepresentantesForaPeriodo on venda.RepresentanteID equals representante.ID
                join cidade in _virtualDatabase.CidadesForaPeriodo on cliente.CidadeID equals cidade.ID
                join estado in _virtualDatabase.EstadosForaPeriodo on cidade.EstadoID equals estado.ID
                group new { vendaProduto, representante, venda } by new { cliente, cidade, estado }
                    into g
                select new ClienteAberto(
                    g.Key.cliente,
                    string.Join(", ", g.Select(x => x.representante).Distinct()),
                    g.Sum(x => x.vendaProduto.Valor),
                    g.Key.cidade.Nome + " - " + g.Key.estado.Nome)
            ).OrderByDescending(x => x.ValorInicial).ToList();
            token.ThrowIfCancellationRequested();
            ClientesAbertos = clientesAbertos;

            // Builds the singular or plural phrase: 1 gives "1 cliente" and "aberto nesse dia,
            // comprou"; 0 or 3 give "0 clientes" or "3 clientes" with the plural verb.
            DescricaoClientesAbertosText = new DescricaoClientesAbertos(
                ClientesAbertos.Count == 1 ? "1 cliente" : $"{ClientesAbertos.Count} clientes",
                ClientesAbertos.Count == 1 ? "aberto nesse dia, comprou" : $"abertos nesse dia, compraram",
                ClientesAbertos.Sum(x => x.ValorInicial)
                );
        }


        // Works out every indicator for the day against the comparison day, then keeps a fixed
        // subset as the main ones.
        void CarregaIndicadoresDoDia(DateOnly data, List<Venda> vendasOntem, List<VendaProduto> vendasProdutoOntem,
            List<Venda> vendasDiaAnterior, List<VendaProduto> vendasProdutoDiaAnterior)
        {
            var indicadores = GetIndicadores(vendasOntem, vendasProdutoOntem, vendasDiaAnterior,
                vendasProdutoDiaAnterior);
            token.ThrowIfCancellationRequested();
            IndicadoresDoDia = indicadores;

            // Membership is checked against these six types only.
            var principais = new[]
            {
                eTipoSelecao.Rentabilidade,
                eTipoSelecao.Cliente,
                eTipoSelecao.Pedido,
                eTipoSelecao.Quantidade,
                eTipoSelecao.TicketMedio,
                eTipoSelecao.Margem
            };

            // Where keeps the order of IndicadoresDoDia, which GetIndicadores sorted by type
            // order.
            PrincipaisIndicadoresDoDia = IndicadoresDoDia.Where(indicador => principais.Contains(indicador.TipoSelecao))
                .ToList();

            IndicadoresDoDiaCarregados = true;
        }

        void CarregaMaioresPedidos(List<Venda> vendasMes, List<VendaProduto> vendasProdutosMes)
        {
            ArgumentNullException.ThrowIfNull(vendasMes);
            ArgumentNullException.ThrowIfNull(vendasProdutosMes);
            ArgumentNullException.ThrowIfNull(_virtualDatabase);

            // Passes a count of 10 to the ranking helper; the token check comes before the
            // assignment, so a cancelled run leaves MaioresPedidos unchanged.
            var maioresPedidos = PedidoItemRanking.GetMaioresPedidos(_virtualDatabase, vendasMes, vendasProdutosMes, 10);
            token.ThrowIfCancellationRequested();
            MaioresPedidos = maioresPedidos;
        }

        // Reads client activity once on the calling thread, then fills the new, recovered and
        // inactive lists in parallel. NovidadesOptions is built only after all three are done.
        async Task CarregaKpis(DateOnly data, List<Venda> vendasDia, List<VendaProduto> vendasProdutosDia)
        {
            var atividades = GetClientesAtividade(data);
            await Task.WhenAll(
                Task.Run(CarregaNovidadesClientesNovos),
                Task.Run(CarregaNovidadesClientesRecuperados),
                Task.Run(CarregaNovidadesClientesInativos));


            token.ThrowIfCancellationRequested();
            NovidadesOptions = new NovidadesOptions
            {
                Data = data,
                Database = _virtualDatabase,
                VendasDia = vendasDia,
                VendasProdutosDia = vendasProdutosDia,
                ClientesNovos = ClientesNovos,
                ClientesRecuperados = ClientesRecuperados,
                ClientesInativos = ClientesInativos
            };

            return;

            void CarregaNovidadesClientesNovos()
            {
                // Without a key or with a null value the list is empty, because
                // GetClientesAtividade adds a key only for activity types that had matches.
                ClientesNovos = atividades.ContainsKey(eTipoAtividade.Novo) && atividades[eTipoAtividade.Novo] != null
                    ? atividades[eTipoAtividade.Novo].Select(c => c).ToList()
                    : new List<Cliente>();
            }

            void CarregaNovidadesClientesRecuperados()
            {
                ClientesRecuperados = atividades.ContainsKey(eTipoAtividade.Recuperado) &&
                                      atividades[eTipoAtividade.Recuperado] != null
                    ? atividades[eTipoAtividade.Recuperado].Select(c => c).ToList()
                    : new List<Cliente>();
            }

            void CarregaNovidadesClientesInativos()
            {
                // ToList forces the deferred join in GetClientesInativos to run here, before the
                // cancellation check.
                var inativos = GetClientesInativos(data).ToList();
                token.ThrowIfCancellationRequested();
                ClientesInativos = inativos;
            }
        }

        // Splits the day's distinct clients into new and recurrent, updates the pie chart, the
        // descriptions, the share fractions and the button flags.
        void CarregaGraficoClientes(List<Venda> vendasUltimoDia)
        {
            var clientesDoDia = vendasUltimoDia.Select(venda => venda.ClienteID).Distinct().ToArray();

            // quantidadeRecorrentes counts the day's distinct clients with a sale before the day
            // (recurrent), and quantidadeNovos counts the rest (new). Example: 5 distinct clients, 2
            // with earlier sales, gives quantidadeRecorrentes = 2, quantidadeNovos = 3, a new share of
            // 0.6 and a recurrent share of 0.4.
            var quantidadeRecorrentes = clientesDoDia
                                    .Where(cliente => PossuiVendasAntesDa(cliente))
                                    .Count();

            var quantidadeNovos = clientesDoDia.Length - quantidadeRecorrentes;

            // These short texts become the pie series names; the longer descriptions below use
            // their own wording for zero.
            var textoNovos = quantidadeNovos == 1 ? "1 novo" : $"{quantidadeNovos} novos";
            var textoRecorrentes = quantidadeRecorrentes == 1 ? "1 recorrente" : $"{quantidadeRecorrentes} recorrentes";

            token.ThrowIfCancellationRequested();
            // Overwriting element 0 keeps the same collections, so the series bound in
            // IniciaGraficos redraw with the new counts.
            _seriesClientesNovos[0] = quantidadeNovos;
            _seriesClientesRecorrentes[0] = quantidadeRecorrentes;
            SeriesClientesAtendidos[0].Name = textoNovos;
            SeriesClientesAtendidos[1].Name = textoRecorrentes;
            GraficoClientesNovosDescricao = quantidadeNovos switch
            {
                1 => "1 novo",
                0 => "Nenhum novo",
                _ => $"{quantidadeNovos} novos"
            };
            GraficoClientesJaCompraramDescricao = quantidadeRecorrentes switch
            {
                1 => "1 já comprava",
                0 => "Nenhum recorrente",
                _ => $"{quantidadeRecorrentes} já compravam"
            };
            // With no clients on the day this is 0f / 0, which gives NaN, and the recurrent share
            // is then NaN too.
            GraficoClientesPercentualNovos = Convert.ToSingle(quantidadeNovos) / clientesDoDia.Length;
            GraficoClientesPercentualJaCompraram = 1 - GraficoClientesPercentualNovos;
            GraficoClientesJaCompraram = [.. clientesDoDia
                                                    .Except(ClientesNovos.Select(x => x.ID).ToArray())
                                                    .Join(
                                                            _virtualDatabase.TodosClientes,
                                                            clienteID => clienteID,
                                                            cliente => cliente.ID,
                                                            (clienteID, cliente) => cliente
                                                    )];

            GraficoBotaoNovosHabilitado = quantidadeNovos != 0;
            GraficoBotaoRecorretesHabilitado = quantidadeRecorrentes != 0;
        }

        #endregion
    }

    /// <summary>
    /// Rebuilds the map for the selected day from the sales cached by the last load; does nothing
    /// without a day.
    /// </summary>
    public void LoadMapa()
    {
        if (!Data.HasValue)
            return;

        LoadMapa(Data.Value, _vendasDoDia);
    }

    /// <summary>
    /// A one-day period from dia to dia, so the map covers exactly the day being shown.
    /// </summary>
    public void LoadMapa(DateOnly dia, List<Venda> vendasDoDia)
    {
        MapaVendasOptions = new MapaVendasOptions
        {
            Database = _virtualDatabase,
            Periodo = new Periodo(dia, dia),
            Vendas = vendasDoDia
        };
    }

    /// <summary>
    /// Turns each accessible element into an Indicador holding the day's total, the comparison
    /// total and their evolution. It leaves out three element categories and five specific element
    /// types.
    /// </summary>
    private List<Indicador> GetIndicadores(List<Venda> vendas, List<VendaProduto> vendasProduto, List<Venda> vendasAnteriores, List<VendaProduto> vendasProdutoAnteriores)
    {
        // AsParallel runs GetTotal for the day and the comparison day on several threads and does
        // not keep source order, so the final OrderBy by type order restores a fixed order. The
        // background color is the element color at 20% opacity.
        return ElementoFactory.GetElementos(_virtualDatabase)
            .Where(x => x.PossuiAcesso &&
                        !new[] { eCategoriaElemento.KPIClientes, eCategoriaElemento.KPIPeriodo, eCategoriaElemento.Data }.Contains(x.CategoriaElemento) &&
                        !new[] { eTipoSelecao.PedidosPorDiaDaSemana,
                                 eTipoSelecao.TempoDeVidaCliente,
                                 eTipoSelecao.FrequenciaCompraClienteDia,
                                 eTipoSelecao.LTV,
                                 eTipoSelecao.TipoOperacao,
                               }.Contains(x.TipoElemento)
                )
            .AsParallel()
            .Select(x => new
            {
                Tipo = x,
                Valor = x.GetTotal(vendas, vendasProduto),
                ValorAnterior = x.GetTotal(vendasAnteriores, vendasProdutoAnteriores)
            })
            .Select(x => new
            {
                x.Tipo,
                x.Valor,
                x.ValorAnterior,
                Evolucao = CalculadoraKPI.Evolucao(x.Valor, x.ValorAnterior)
            })
            .Select(x => new Indicador(x.Tipo.NomePlural, x.Tipo.Cor,
                    x.Tipo.Cor.ApplyOpacity(0.2), x.Tipo.Icone,
                    x.Tipo.FormatoTotal.Invoke(x.Valor), x.Evolucao,
                    x.Tipo.FormatoTotal.Invoke(x.ValorAnterior), x.Tipo.Descricao,
                    x.Tipo.TipoElemento, x.Tipo.CategoriaElemento.GetDescription(),
                    false,
                    Indicador.GetDescricaoClick(x.Tipo, x.Valor)
                )
            )
            .OrderBy(tipo => tipo.TipoSelecao.GetOrder()).ToList();
    }

    /// <summary>
    /// Builds one Y axis with the given labels, its text and separator colors and its font read
    /// from application resources. Separator lines are turned off.
    /// </summary>
    public static List<LiveChartsCore.SkiaSharpView.Axis> GetRankingYAxis(IList<string> labels)
    {
        List<Axis> YAxes = [];
        YAxes.Add(new Axis
        {
            Labels = labels,
            TextSize = 11,
            LabelsPaint = new SolidColorPaint
            {
                Color = SKColor.Parse(Convert.ToString(Application.Current.FindResource("TextoSecundario"))!),
                FontFamily = Application.Current.FindResource("Bold")!.ToString()
            },
            SeparatorsPaint = new SolidColorPaint(SKColor.Parse(Convert.ToString(Application.Current.FindResource("Borda"))!)),
            ShowSeparatorLines = false,
        });
        return YAxes;
    }

    #endregion

    #region Comandos

    /// <summary>
    /// A new Command is created on each read. Data's setter re-notifies both command properties so
    /// bindings pick up the new one. With a null Data the command leaves it null.
    /// </summary>
    public ICommand IrParaDataAnterior => new Command(() => Data = Data?.AddDays(-1));
    public ICommand IrParaProximaData => new Command(() => Data = Data?.AddDays(1));

    #endregion



    #region Gets de Dados Auxiliares e Pessoais

    #region Listas Pessoais

    private static List<TipoComparacaoDiaItem> GetTiposComparacoes() => TipoComparacaoDiaFactory.GetTiposComparacao().ToList();

    /// <summary>
    /// For each comparison option, asks the factory for the comparison day that follows from the
    /// given day inside the allowed period, and stores it as display text.
    /// </summary>
    private void AtualizaDescricoesTiposComparacoes(DateOnly data)
    {
        if (TiposComparacoes == null) return;

        foreach (var tipoComparacao in TiposComparacoes)
        {
            var diaAnterior = TipoComparacaoDiaFactory.GetTipoComparacao(tipoComparacao.TipoComparacao)
                                            .GetDiaAnterior(data, _virtualDatabase.PeriodoPermitido);

            tipoComparacao.DataFormatada = GetDescricao(diaAnterior);
        }
        return;

        // Empty text when no comparison day exists. Otherwise it is the short date in the current
        // culture followed by the weekday name in parentheses.
        string GetDescricao(DateOnly? dataEncontrada)
        {
            if (dataEncontrada == null) return "";
            var diaDaSemana = dataEncontrada.Value.GetNomeDiaDaSemana();
            return dataEncontrada.Value.ToShortDateString() + " (" + diaDaSemana + ")";
        }
    }

    /// <summary>
    /// Needs TipoComparacaoDia to be set. A null result means no comparison day in the allowed
    /// period, and callers then skip loading.
    /// </summary>
    private void AtualizaDataAnterior()
    {
        if (!Data.HasValue) return;

        DataAnterior = TipoComparacaoDiaFactory.GetTipoComparacao(TipoComparacaoDia.TipoComparacao)
                                                    .GetDiaAnterior(Data.Value, _virtualDatabase.PeriodoPermitido);
    }

    /// <summary>
    /// Uses all sales, not only those in the selected period. Max throws InvalidOperationException
    /// when there are none.
    /// </summary>
    private DateOnly GetUltimoDiaVendas() => _virtualDatabase.TodasVendas.Max(v => v.Emissao);

    /// <summary>
    /// Finds clients marked inactive whose last sale was exactly the configured number of months
    /// before the given day.
    /// </summary>
    private IEnumerable<Cliente> GetClientesInativos(DateOnly data)
    {
        var mesesSemAtividade = Preferencias.GetPreferencias().Atividade_MesesInativo;
        // With 3 months configured, the 15th of a month maps to the 15th three months earlier.
        // AddMonths moves a day the target month lacks back to that month's last day.
        var dataInatividade = data.AddMonths(-1 * mesesSemAtividade);

        var atividades = AtividadeService.GetAtividadeNaData(new Model.Elemento.Cliente(_virtualDatabase),
            data,
            _virtualDatabase.PeriodoSelecionado,
            _virtualDatabase.PeriodoPermitido,
            ConfiguracoesAtividade.GetFromPreferences(),
            Preferencias.GetPreferencias().DesconsiderarDevolucoes);

        // Deferred query: it runs when the caller enumerates it, which
        // CarregaNovidadesClientesInativos does with ToList.
        return _virtualDatabase.ClientesForaPeriodo
            .Join(atividades, cliente => cliente.ID, atividade => atividade.ElementoID, (cliente, atividade) => new { Cliente = cliente, Atividade = atividade })
            .Where(a => a.Atividade.UltimaVenda == dataInatividade &&
                        a.Atividade.TipoAtividade == eTipoAtividade.Inativo)
            .Select(a => a.Cliente);
    }

    /// <summary>
    /// Groups clients by activity type, keeping recovered clients whose last sale and new clients
    /// whose first sale fall on the given day. Activity is computed at the database's
    /// DataFinalSelecionada, and the day is used only in the filter.
    /// </summary>
    private Dictionary<eTipoAtividade, IEnumerable<Cliente>> GetClientesAtividade(DateOnly data)
    {
        var atividades = AtividadeService.GetAtividadeNaData(new Model.Elemento.Cliente(_virtualDatabase),
            _virtualDatabase.DataFinalSelecionada,
            _virtualDatabase.PeriodoSelecionado,
            _virtualDatabase.PeriodoPermitido,
            ConfiguracoesAtividade.GetFromPreferences(),
            Preferencias.GetPreferencias().DesconsiderarDevolucoes);

        // Types with no matching client get no key. The values are deferred queries over the
        // grouped rows.
        return _virtualDatabase.ClientesForaPeriodo
                                    .Join(atividades, cliente => cliente.ID, atividade => atividade.ElementoID, (cliente, atividade) => new { Cliente = cliente, Atividade = atividade })
                                    .Where(a => (a.Atividade.UltimaVenda == data && a.Atividade.TipoAtividade == eTipoAtividade.Recuperado) ||
                                                (a.Atividade.PrimeiraVenda == data && a.Atividade.TipoAtividade == eTipoAtividade.Novo))
                                    .GroupBy(a => a.Atividade.TipoAtividade)
                                    .Select(g => new
                                    {
                                        TipoAtividade = g.Key,
                                        Clientes = g.Select(c => c.Cliente)
                                    })
                                    .ToDictionary(key => key.TipoAtividade, values => values.Clientes);
    }
    #endregion

    internal static (string, string) FrasesDemonstracao()
    {
        List<(string titulo, string mensagem)> frases = new()
            {
                ("Já pensou em ver suas vendas assim?", "O Cyreren BI é uma plataforma completa de gestão comercial. Clique aqui e integre suas vendas."),
                ("Ainda analisa seus números pelo Excel?", "Eleve seu acompanhamento a um novo nível com um software especializado em análises comerciais."),
                ("Quer ver suas vendas aqui?", "Dezenas de dashboards, relatórios e insights podem ser utilizados com os dados de sua empresa. E você pode testar gratuitamente hoje mesmo.")
            };

        // A new Random for each call picks an index from 0 to Count - 1.
        return frases[new Random().Next(frases.Count)];
    }

    /// <summary>
    /// ValorInicial is the summed value from CarregaClientesAbertos, and Cidade is the city and
    /// state text joined with " - ".
    /// </summary>
    public record ClienteAberto(Cliente Cliente, string Representante, decimal ValorInicial, string Cidade);
    public record DescricaoClientesAbertos(string Parte1, string Parte2, decimal Valor);

    #endregion

    #region INotify

    protected void OnPropertyChanged(PropertyChangedEventArgs eventArgs) => PropertyChanged?.Invoke(this, eventArgs);

    protected void OnPropertyChanged([CallerMemberName] string? propertyName = null) =>
        OnPropertyChanged(new PropertyChangedEventArgs(propertyName));

    /// <summary>
    /// Uses the default equality comparer. Lists compare by reference, so any new list raises a
    /// notification even with the same items. Returns whether the value changed.
    /// </summary>
    protected bool SetProperty<T>(ref T storage, T value, [CallerMemberName] string? propertyName = null)
    {
        if (EqualityComparer<T>.Default.Equals(storage, value)) return false;

        storage = value;
        OnPropertyChanged(propertyName);
        return true;
    }

    #endregion
}
