/*
 * Takes the element type from the module settings and builds the loyalty choices before the XAML
 * loads. Atualiza then computes the opened customers per entity off the UI thread and hands them
 * to the totals table through ParametrosTotais. Selecting rows there fills ParametrosClientes for
 * the customers table, and each refresh clears it. Changing the element reruns Atualiza, and so
 * does changing the loyalty window once a first load exists. Failures are logged and recorded in
 * telemetry, and the previous parameters are left in place.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using Serilog;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Views.Modulos;
using ValraRen.Views.Modulos.AberturasEPerdas.AberturaClientes;
using ValraRen.Views.Modulos.AberturasEPerdas.TotalAberturas;
using ValraRen.Views.Modulos.AberturasEPerdas.TotalAberturas.TabelaTotais;
using ValraRen.VirtualDatabase.DataModel;
using Views.Modulos.AberturasEPerdas.TotalAberturas.TabelaClientes;

namespace Views.Modulos.AberturasEPerdas.TotalAberturas;

/// <summary>
/// "Clientes Abertos" (eModulo.Aquisicao): the customers whose first purchase falls in the selected
/// period, per entity of the chosen element (first table, with their loyalty), and the customers of
/// the rows selected there (second table).
/// </summary>
public partial class TotalAberturasView : UserControl, IModulo, INotifyPropertyChanged
{
    private readonly Database _virtualDatabase;

    public event PropertyChangedEventHandler? PropertyChanged;
    public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;
    public event EventHandler<NavegarModuloEventArgs>? NavegarParaModulo;
    public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosRapidosAlterados;
    public event EventHandler<DataSelecionadaRelatorioEventArgs>? DataSelecionada;

    /// <summary>
    /// Without settings, representatives are the element.
    /// </summary>
    public TotalAberturasView(Database virtualDatabase)
        : this(virtualDatabase, new ConfiguracoesTotalAberturas(eTipoSelecao.Representante)) { }

    public TotalAberturasView(Database virtualDatabase, IConfiguracoesModulo configuracoes)
    {
        _virtualDatabase = virtualDatabase;
        // Settings of any other type, or null, also fall back to representatives.
        Elemento = (configuracoes as ConfiguracoesTotalAberturas)?.Elemento ?? eTipoSelecao.Representante;

        // The loyalty window starts at the months after which a customer turns inactive.
        int mesesInativo = ConfiguracoesAtividade.GetFromPreferences().MesesParaSeTornarInativo;
        // Windows of zero or fewer months are dropped, duplicates are removed and the rest are
        // sorted ascending. With 6 inactivity months the list is 3, 6, 12, 24; with 9 it becomes
        // 3, 6, 9, 12, 24.
        ListaFidelizacao = new[] { 3, 6, 12, 24, mesesInativo }.Where(meses => meses > 0).Distinct().Order()
            .Select(meses => new ListaFidelizacaoItem { Meses = meses, Descricao = meses == 1 ? "1 mês" : $"{meses} meses" })
            .ToList();
        // This finds the inactivity window whenever it is above zero, since that value is always
        // put in the list; otherwise the selection is null.
        FidelizacaoSelecionada = ListaFidelizacao.FirstOrDefault(item => item.Meses == mesesInativo);

        // The loyalty list and its selection already hold values when the XAML is loaded.
        InitializeComponent();
        // The selection button exists only after InitializeComponent, so it gets the database and
        // the current element here.
        BotaoSelecaoElemento.VirtualDatabase = virtualDatabase;
        BotaoSelecaoElemento.TipoSelecao = Elemento;
    }

    public eModulo TipoModulo => eModulo.Aquisicao;
    public string Nome => "Clientes Abertos";
    public ImageSource? Icone => TryFindResource("IconeMenuTotalAberturas") as ImageSource;
    public bool EstaProcessando { get; set; }
    public bool TelaGrande { get; set; }
    public double LarguraMinimaTelaGrande { get; set; } = 800;
    public bool PermiteFiltros => true;
    public bool PermiteData => true;

    public eTipoSelecao Elemento { get; private set; }
    public List<ListaFidelizacaoItem> ListaFidelizacao { get; }
    public ListaFidelizacaoItem FidelizacaoSelecionada { get; set; }
    public TabelaTotaisParams? ParametrosTotais { get; private set; }
    public TabelaClientesParams? ParametrosClientes { get; private set; }

    public async Task Atualiza()
    {
        EstaProcessando = true;
        try
        {
            var elemento = ElementoFactory.GetElementoFiltro(Elemento, _virtualDatabase);
            // The period is read on the UI thread before the task starts, so the background work
            // uses the period as it is at call time.
            var periodo = _virtualDatabase.PeriodoSelecionado;

            var entidadesAberturas = await Task.Run(() => AberturaClientesServices.GetClientesAbertosPorEntidade(elemento, _virtualDatabase, periodo));

            ParametrosTotais = new TabelaTotaisParams
            {
                EntidadesAberturas = entidadesAberturas,
                Elemento = elemento,
                MesesFidelizacao = FidelizacaoSelecionada.Meses
            };
            // Customers of an earlier row selection are cleared, since the rows they came from are
            // replaced.
            ParametrosClientes = null;
        }
        catch (Exception ex)
        {
            Log.Error(ex, "Erro ao carregar o módulo Clientes Abertos");
            TelemetriaStorage.RegistrarErro("Erro ao carregar módulo Clientes Abertos");
        }
        finally
        {
            // The flag is reset whether the load succeeded or failed.
            EstaProcessando = false;
        }
    }

    private void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
        Log.Information("Clientes Abertos");
        TelemetriaStorage.RegistrarEvento("Clientes Abertos");
    }

    private async void BotaoSelecaoElemento_SelecaoAlterada(object? sender, EventArgs e)
    {
        // The element is read back from the button before reloading, so Atualiza uses the new
        // choice.
        Elemento = BotaoSelecaoElemento.TipoSelecao;
        await Atualiza();
    }

    private async void Fidelizacao_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        // Before the first successful Atualiza, a change of loyalty window does not load anything.
        if (ParametrosTotais is not null)
            await Atualiza();
    }

    private void TabelaTotais_ClientesSelecionadosChanged(object? sender, ClientesSelecionadosEventArgs e)
    {
        // The loyalty window used is the one selected now, not necessarily the one the totals were
        // loaded with.
        ParametrosClientes = new TabelaClientesParams
        {
            ClientesSelecionadosIDs = e.ClientesIDs,
            VirtualDatabase = _virtualDatabase,
            MesesFidelizacao = FidelizacaoSelecionada.Meses
        };
    }

    /// <summary>
    /// The view holds nothing to release.
    /// </summary>
    public void Dispose() { }
}
