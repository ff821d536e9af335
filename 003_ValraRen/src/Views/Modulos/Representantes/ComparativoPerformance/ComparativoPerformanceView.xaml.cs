/*
 * Works out the comparison period and its sales, hands both periods' sales to BlocosFactory, and
 * publishes the cards it returns through Blocos, whose replacement notifies the bound view.
 * Atualiza runs on Loaded. Its errors reach the Loaded handler, which logs them and leaves the
 * previous cards in place. EstaProcessando is set for the whole of Atualiza and reset in finally,
 * even when it throws.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Cyreren.Helpers.Datas;
using Serilog;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Modulos.Representantes.ComparativoPerformance.BlocoValores;

namespace ValraRen.Views.Modulos.Representantes.ComparativoPerformance;

/// <summary>
/// The representatives' performance panel: one card per indicator (BlocosFactory) for the selected
/// period against the period of the same length just before it; a card opens its ranking tab
/// (AbaFactory).
/// </summary>
public partial class ComparativoPerformanceView : UserControl, IModulo, INotifyPropertyChanged
{
    private readonly Database _virtualDatabase;

    /// <summary>
    /// The list is replaced as a whole rather than changed in place, so the setter's notification
    /// is what refreshes the cards.
    /// </summary>
    private List<BlocoValorParams> _blocos = [];
    public List<BlocoValorParams> Blocos
    {
        get => _blocos;
        private set { _blocos = value; OnPropertyChanged(nameof(Blocos)); }
    }

    public ComparativoPerformanceView(Database virtualDatabase)
    {
        _virtualDatabase = virtualDatabase;
        InitializeComponent();
        TelemetriaStorage.RegistrarEvento("Painel de Performance");
    }

    public eModulo TipoModulo => eModulo.ComparativoDePerformance;
    public string Nome => "Painel de Performance";
    public ImageSource? Icone => TryFindResource("IconeComparativoRepresentantes") as ImageSource;
    public bool PermiteFiltros => true;
    public bool PermiteData => true;
    public bool TelaGrande { get; set; }
    public double LarguraMinimaTelaGrande { get; set; } = 800;

    private bool _estaProcessando;
    public bool EstaProcessando
    {
        get => _estaProcessando;
        set { _estaProcessando = value; OnPropertyChanged(nameof(EstaProcessando)); }
    }

    public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;
    public event EventHandler<NavegarModuloEventArgs>? NavegarParaModulo;
    public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosRapidosAlterados;
    public event EventHandler<DataSelecionadaRelatorioEventArgs>? DataSelecionada;
    public event PropertyChangedEventHandler? PropertyChanged;

    /// <summary>
    /// Because this is async void, an exception would otherwise reach the dispatcher. The catch
    /// logs it and records it for telemetry instead.
    /// </summary>
    private async void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
        try
        {
            await Atualiza();
        }
        catch (Exception ex)
        {
            Log.Error(ex, "Erro ao carregar o painel de performance");
            TelemetriaStorage.RegistrarErro("Painel de Performance: " + ex.Message);
        }
    }

    public async Task Atualiza()
    {
        EstaProcessando = true;
        try
        {
            var periodo = _virtualDatabase.PeriodoSelecionado;
            // This is the period's length in days, with both ends counted. The previous period has
            // the same number of days and ends the day before the start. For example, 10 to 19
            // January gives 10 days, so the previous period is 31 December to 9 January.
            var dias = periodo.Final.DayNumber - periodo.Inicial.DayNumber + 1;
            var periodoAnterior = new Periodo(periodo.Inicial.AddDays(-dias), periodo.Inicial.AddDays(-1));

            // Sales outside the selected period are held in VendasForaPeriodo. The previous
            // period's sales are taken from there by date, and their product lines are then found
            // through the sale IDs.
            var vendasPeriodoAnterior = _virtualDatabase.VendasForaPeriodo.Where(venda => periodoAnterior.PossuiData(venda.Emissao)).ToList();
            var idsPeriodoAnterior = vendasPeriodoAnterior.Select(venda => venda.ID).ToHashSet();

            var fabrica = BlocosFactory.GetBlocosFactory(
                _virtualDatabase,
                periodo,
                periodoAnterior,
                _virtualDatabase.Vendas.ToList(),
                _virtualDatabase.VendasProduto.ToList(),
                vendasPeriodoAnterior,
                _virtualDatabase.VendasProdutoForaPeriodo.Where(item => idsPeriodoAnterior.Contains(item.VendaID)).ToList(),
                Preferencias.GetPreferencias().DesconsiderarDevolucoes);

            // Cards that return null (values the user may not see) are left out.
            var dados = new List<BlocoValorDados?>
            {
                await fabrica.GetVendas(),
                await fabrica.GetClientesAtendidos(),
                await fabrica.GetClientesAbertos(),
                await fabrica.GetPedidos(),
                await fabrica.GetTicketMedio(),
                await fabrica.GetRentabilidade(),
                await fabrica.GetMargem(),
                await fabrica.GetProdutos(),
                await fabrica.GetCidades()
            };

            // Card order on screen follows the order of the calls above. Every card gets the same
            // two short period names.
            Blocos = dados.OfType<BlocoValorDados>()
                .Select(bloco => new BlocoValorParams
                {
                    ValorDados = bloco,
                    NomePeriodo = periodo.ToShortString(),
                    NomePeriodoAnterior = periodoAnterior.ToShortString(),
                    TipoRanking = bloco.TipoRanking
                })
                .ToList();
        }
        finally
        {
            EstaProcessando = false;
        }
    }

    private void Bloco_BlocoClicado(object? sender, EventArgs e)
    {
        if (sender is not BlocoValoresControl bloco)
            return;

        // The filter list is copied with ToList and the period is cloned, so the new tab starts
        // from the panel's current selection.
        var pagina = AbaFactory.GetPaginaView(bloco.TipoRanking, _virtualDatabase, _virtualDatabase.Filtros.ToList(), _virtualDatabase.PeriodoSelecionado.Clone());
        AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(pagina));
    }

    public void Dispose() { }

    private void OnPropertyChanged(string nome) => PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nome));
}
