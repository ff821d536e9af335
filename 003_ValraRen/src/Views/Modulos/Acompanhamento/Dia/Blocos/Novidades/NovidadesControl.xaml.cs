/*
 * Shows the day's news panel. When an Options object is assigned, the control copies the day's
 * date, sales, sale items and database, and takes the new, recovered and lost client lists as
 * given. It then works out new cities, states and representatives in three parallel background
 * tasks. Something counts as new when the day's sales reach it but no sale in VendasForaPeriodo
 * dated before the day does. Once all three finish, it sets PossuiConquistas and
 * NovidadesDoDiaCarregadas, and each button click turns one list into report filters and raises
 * AdicionarAba with a new tab.
 */
using PopupSelecao = ValraRen.Views.Controls.PopupSelecao;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using ValraRen.Model;
using ValraRen.Views.Controls;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas;
using ValraRen.Views.Modulos.Clientes.Atividade;
using ValraRen.Views.Pagina;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Filtro = Cyreren.Services.Model.Filtro;
using eTipo = Cyreren.Services.Model.eTipo;
using INotifyPropertyChanged = System.ComponentModel.INotifyPropertyChanged;
using MouseEventArgs = System.Windows.Input.MouseEventArgs;
using PropertyChangedEventArgs = System.ComponentModel.PropertyChangedEventArgs;

namespace ValraRen.Views.Modulos.Acompanhamento.Dia.Blocos.Novidades;

/// <summary>
/// Lógica interna para NovidadesControl.xaml
/// </summary>
public partial class NovidadesControl : INotifyPropertyChanged
{

    #region Atributos

    /// <summary>
    /// Copied from Options in Atualiza. The click handlers read _data and _virtualDatabase later,
    /// so they always reflect the last Options applied.
    /// </summary>
    private DateOnly _data;
    private List<Venda> _vendasDia = [];
    private List<VendaProduto> _vendasProdutosDia = [];
    /// <summary>
    /// When this is null, the three derivations leave their lists unchanged and every click handler
    /// returns without raising AdicionarAba.
    /// </summary>
    private Database _virtualDatabase;

    #endregion

    #region Propriedades

    #region Options

    /// <summary>
    /// The default is null. OnOptionsChanged runs when a different value is assigned, and it is the
    /// only path into Atualiza in this file.
    /// </summary>
    public static readonly DependencyProperty OptionsProperty = DependencyProperty.Register(nameof(Options), typeof(NovidadesOptions), typeof(NovidadesControl), new FrameworkPropertyMetadata(null, OnOptionsChanged));

    private static void OnOptionsChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        (dependencyObject as NovidadesControl)?.Atualiza();
    }

    public NovidadesOptions Options
    {
        get => (NovidadesOptions)GetValue(OptionsProperty);
        set => SetValue(OptionsProperty, value);
    }

    #endregion

    #region NovidadeDoDiaCarregados

    /// <summary>
    /// Starts false and is set true at the end of LoadNovidadesDiaAsync. Nothing in this file sets
    /// it back to false, so it stays true after the first completed load.
    /// </summary>
    private bool _novidadesDoDiaCarregadas;

    public bool NovidadesDoDiaCarregadas
    {
        get => _novidadesDoDiaCarregadas;
        set
        {
            if (_novidadesDoDiaCarregadas == value) return;

            _novidadesDoDiaCarregadas = value;
            OnPropertyChanged();
        }
    }

    #endregion

    #region PossuiConquistas

    /// <summary>
    /// Starts true, so until the first load finishes the control reports that there are
    /// achievements. It is recomputed after each load.
    /// </summary>
    private bool _possuiConquistas = true;

    public bool PossuiConquistas
    {
        get => _possuiConquistas;
        set
        {
            if (_possuiConquistas == value) return;

            _possuiConquistas = value;
            OnPropertyChanged();
        }
    }

    #endregion

    #region ClientesNovos

    /// <summary>
    /// Equals on a List compares references, so assigning a different list instance raises both
    /// notifications even when the contents match. The description is notified too because it is
    /// derived from Count.
    /// </summary>
    private List<Cliente> _clientesNovos = [];

    public List<Cliente> ClientesNovos
    {
        get => _clientesNovos;
        private set
        {
            if (Equals(_clientesNovos, value)) return;

            _clientesNovos = value;
            OnPropertyChanged(nameof(DescricaoClientesNovos));
            OnPropertyChanged();
        }
    }

    #endregion

    #region ClientesRecuperados

    private List<Cliente> _clientesRecuperados = [];

    public List<Cliente> ClientesRecuperados
    {
        get => _clientesRecuperados;
        private set
        {
            if (Equals(_clientesRecuperados, value)) return;

            _clientesRecuperados = value;
            OnPropertyChanged(nameof(DescricaoClientesRecuperados));
            OnPropertyChanged();
        }
    }

    #endregion

    #region ClientesInativos

    private List<Cliente> _clientesInativos = [];

    public List<Cliente> ClientesInativos
    {
        get => _clientesInativos;
        private set
        {
            if (Equals(_clientesInativos, value)) return;

            _clientesInativos = value;
            OnPropertyChanged(nameof(DescricaoClientesInativos));
            OnPropertyChanged();
        }
    }

    #endregion

    #region CidadesNovas

    /// <summary>
    /// Assigned from a thread-pool task in LoadNovidadesDiaAsync, so its change notifications are
    /// raised off the UI thread. The same holds for EstadosNovos and RepresentantesNovos.
    /// </summary>
    private List<Cidade> _cidadesNovas = [];

    public List<Cidade> CidadesNovas
    {
        get => _cidadesNovas;
        private set
        {
            if (Equals(_cidadesNovas, value)) return;

            _cidadesNovas = value;
            OnPropertyChanged(nameof(DescricaoCidadesNovas));
            OnPropertyChanged();
        }
    }

    #endregion

    #region EstadosNovos

    private List<Estado> _estadosNovos = [];

    public List<Estado> EstadosNovos
    {
        get => _estadosNovos;
        private set
        {
            if (Equals(_estadosNovos, value)) return;

            _estadosNovos = value;
            OnPropertyChanged(nameof(DescricaoEstadosNovos));
            OnPropertyChanged();
        }
    }

    #endregion

    #region RepresentantesNovos

    private List<Representante> _representantesNovos = [];

    public List<Representante> RepresentantesNovos
    {
        get => _representantesNovos;
        private set
        {
            if (Equals(_representantesNovos, value)) return;

            _representantesNovos = value;
            OnPropertyChanged(nameof(DescricaoRepresentantesNovos));
            OnPropertyChanged();
        }
    }

    #endregion

    #region DescricaoClientesNovos

    /// <summary>
    /// Empty when the list is null or empty. For example, 1 client gives "cliente novo" and 3
    /// clients give "clientes novos"; the other descriptions follow the same pattern.
    /// </summary>
    public string DescricaoClientesNovos => GetDescricaoFromQuantidade(ClientesNovos?.Count ?? 0, "cliente novo", "clientes novos");

    #endregion

    #region DescricaoClientesRecuperados

    public string DescricaoClientesRecuperados => GetDescricaoFromQuantidade(ClientesRecuperados?.Count ?? 0, "cliente recuperado", "clientes recuperados");

    #endregion

    #region DescricaoClientesInativos

    public string DescricaoClientesInativos => GetDescricaoFromQuantidade(ClientesInativos?.Count ?? 0, "cliente perdido", "clientes perdidos");

    #endregion

    #region DescricaoCidadesNovas

    public string DescricaoCidadesNovas => GetDescricaoFromQuantidade(CidadesNovas?.Count ?? 0, "cidade nova", "cidades novas");

    #endregion

    #region DescricaoEstadosNovos

    public string DescricaoEstadosNovos => GetDescricaoFromQuantidade(EstadosNovos?.Count ?? 0, "estado novo", "estados novos");

    #endregion

    #region DescricaoRepresentantesNovos

    public string DescricaoRepresentantesNovos => GetDescricaoFromQuantidade(RepresentantesNovos?.Count ?? 0, "representante novo", "representantes novos");

    #endregion

    #endregion

    #region Eventos

    /// <summary>
    /// Raised by each button handler with the tab to open. The control never opens tabs itself.
    /// </summary>
    public event EventHandler<AdicionarAbaEventArgs> AdicionarAba;

    #endregion

    #region Construtores

    public NovidadesControl()
    {
        // Loads the XAML. No data is computed until Options is set.
        InitializeComponent();
    }

    #endregion

    #region Métodos

    /// <summary>
    /// Returns at once when Options is null, leaving the previous lists and flags as they were.
    /// </summary>
    private async Task Atualiza()
    {
        if (Options == null) return;

        _data = Options.Data;
        _vendasDia = Options.VendasDia;
        _vendasProdutosDia = Options.VendasProdutosDia;
        _virtualDatabase = Options.Database;

        // These three client lists arrive precomputed in Options. Only cities, states and
        // representatives are derived here.
        ClientesNovos = Options.ClientesNovos;
        ClientesRecuperados = Options.ClientesRecuperados;
        ClientesInativos = Options.ClientesInativos;

        await LoadNovidadesDiaAsync(_data, _vendasDia, _vendasProdutosDia);
    }

    /// <summary>
    /// Runs the three derivations concurrently. Each writes only its own property, and all three
    /// only read the input lists and the database. PossuiConquistas is computed only after
    /// Task.WhenAll, when all six lists are final.
    /// </summary>
    private async Task LoadNovidadesDiaAsync(DateOnly data, List<Venda> vendasDia, List<VendaProduto> vendasProdutosDia)
    {
        await Task.WhenAll([
            Task.Run(() =>
            {
                // Without a database the list keeps its previous value, which may come from an
                // earlier Options.
                if (_virtualDatabase == null) return;

                // The candidates are the cities of clients who bought on the day. Join is an inner
                // join, so a sale whose client, or whose client's city, is missing from the
                // ForaPeriodo tables contributes nothing.
                var cidadesNovas = vendasDia.Join(_virtualDatabase.ClientesForaPeriodo, venda => venda.ClienteID, cliente => cliente.ID, (venda, cliente) => new { venda, cliente })
                    .Join(_virtualDatabase.CidadesForaPeriodo, a => a.cliente.CidadeID, cidade => cidade.ID, (a, cidade) => cidade).Distinct().ToList();

                // These are the candidate cities that have any sale in VendasForaPeriodo dated
                // before the day. Later dates do not count. Example: a city with a sale today and
                // one last month is not new.
                var cidadesComVendasAnteriores = cidadesNovas.Join(_virtualDatabase.ClientesForaPeriodo, cidade => cidade.ID, cliente => cliente.CidadeID, (cidade, cliente) => new { cidade, cliente }).
                    Join(_virtualDatabase.VendasForaPeriodo
                        .Where(x => x.Emissao < data), a => a.cliente.ID,
                        venda => venda.ClienteID, (a, venda) => a.cidade.ID).Distinct().ToArray();

                // A city is new only if it has no sale before the day.
                CidadesNovas = cidadesNovas.Where(x => !cidadesComVendasAnteriores.Contains(x.ID)).ToList();
            }),
            Task.Run(() =>
            {
                if (_virtualDatabase == null) return;

                // Uses the same candidate pattern one level up: sale to client to city to state,
                // then deduplicated.
                var estadosNovos = vendasDia.Join(_virtualDatabase.ClientesForaPeriodo, venda => venda.ClienteID, cliente => cliente.ID, (venda, cliente) => new { venda, cliente })
                    .Join(_virtualDatabase.CidadesForaPeriodo, a => a.cliente.CidadeID, cidade => cidade.ID, (a, cidade) => new { a, cidade })
                    .Join(_virtualDatabase.EstadosForaPeriodo, a => a.cidade.EstadoID, estado => estado.ID, (a, estado) => estado).Distinct().ToList();

                // States with any sale on an earlier date, reached through every city and client of
                // the state. One earlier sale anywhere in the state excludes it.
                var estadosComVendasAnteriores = estadosNovos.Join(_virtualDatabase.CidadesForaPeriodo, estado => estado.ID, cidade => cidade.EstadoID, (estado, cidade) => new { estado, cidade })
                    .Join(_virtualDatabase.ClientesForaPeriodo, a => a.cidade.ID, cliente => cliente.CidadeID, (a, cliente) => new { a.estado, a.cidade, cliente })
                    .Join(_virtualDatabase.VendasForaPeriodo
                        .Where(x => x.Emissao < data), a => a.cliente.ID,
                        venda => venda.ClienteID, (a, venda) => a.estado.ID).Distinct().ToArray();

                // Example: a sale on the day is in a city of state X. If another city in X had a
                // sale last week, X is dropped, even though that first city may still count as
                // new.
                EstadosNovos = estadosNovos.Where(x => !estadosComVendasAnteriores.Contains(x.ID)).ToList();
            }),
            Task.Run(() =>
            {
                if (_virtualDatabase == null) return;

                // Candidates come straight from each sale's RepresentanteID, without going through
                // clients or cities.
                var representantesNovos = vendasDia.Join(_virtualDatabase.RepresentantesForaPeriodo, venda => venda.RepresentanteID, representante => representante.ID, (venda, representante) => representante).Distinct().ToList();

                // This scans all representatives, not only the candidates, for a sale on a date
                // before the day.
                var representantesComVendasAnteriores = _virtualDatabase.RepresentantesForaPeriodo
                    .Join(_virtualDatabase.VendasForaPeriodo.Where(x => x.Emissao < data), representante => representante.ID,
                        venda => venda.RepresentanteID, (representante, venda) => representante.ID).Distinct().ToArray();

                // Example: representative 7 sold on the day and also two months earlier. ID 7 is
                // then in the earlier set, so 7 is removed.
                RepresentantesNovos = representantesNovos.Where(x => !representantesComVendasAnteriores.Contains(x.ID)).ToList();
            })
        ]);

        // True if any of the six lists has at least one item. This reads every list's Count after
        // all tasks have finished.
        PossuiConquistas = ClientesNovos.Count > 0 || ClientesRecuperados.Count > 0 || ClientesInativos.Count > 0 || CidadesNovas.Count > 0 || EstadosNovos.Count > 0 || RepresentantesNovos.Count > 0;

        NovidadesDoDiaCarregadas = true;
    }

    /// <summary>
    /// Opens the portfolio composition report by city, filtered to the new cities, over a period
    /// from the database's permitted start to the day shown.
    /// </summary>
    private void BotaoCidadesNovas_Click(object sender, RoutedEventArgs e)
    {
        if (_virtualDatabase == null) return;

        //Filtros
        var filtros = CidadesNovas
            .Select(c => new Filtro(eTipo.Cidade, c.ID, c.Nome))
            .ToList();

        // Database filters of other types are kept, but any existing city filter is replaced by
        // the new-city list. Example: filters for client A and city B become the new cities
        // followed by client A.
        filtros.AddRange(_virtualDatabase.Filtros.Where(x => x.Tipo != eTipo.Cidade));

        //Configurações
        var configuracoes = new ConfiguracoesRelatorioComposicaoCarteira(eTipoRelatorio.Cidade);

        //Abas
        var aba = new PaginaView(
            eModulo.RelatorioAtividadeComposicaoCarteira,
            configuracoes,
            filtros,
            new Periodo(_virtualDatabase.PeriodoPermitido.Inicial, _data));

        AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(aba));
    }

    /// <summary>
    /// Opens the sales report grouped by state. Unlike the city and client handlers, this tab is
    /// built without a Periodo argument.
    /// </summary>
    private void BotaoEstadosNovos_Click(object sender, RoutedEventArgs e)
    {
        if (_virtualDatabase == null) return;

        // Filtros
        var filtros = EstadosNovos
            .Select(c => new Filtro(eTipo.Estado, c.ID, c.Nome))
            .ToList();

        // Any existing state filter is replaced by the new states, and filters of every other type
        // are carried over.
        filtros.AddRange(_virtualDatabase.Filtros.Where(x => x.Tipo != eTipo.Estado));

        //Configurações
        var configuracoes = new ConfiguracoesRelatorioVendas(PopupSelecao.eTipoSelecao.Estado);

        //Abas
        var aba = new PaginaView(
            eModulo.RelatorioVendas,
            configuracoes,
            filtros);

        AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(aba));
    }

    /// <summary>
    /// Same as the state handler, but it filters on the new representatives and groups the sales
    /// report by representative, again with no Periodo.
    /// </summary>
    private void BotaoRepresentantesNovos_Click(object sender, RoutedEventArgs e)
    {
        if (_virtualDatabase == null) return;

        // Filtros
        var filtros = RepresentantesNovos
            .Select(c => new Filtro(eTipo.Representante, c.ID, c.Nome))
            .ToList();

        filtros.AddRange(_virtualDatabase.Filtros.Where(x => x.Tipo != eTipo.Representante));

        // Configurações
        var configuracoes = new ConfiguracoesRelatorioVendas(PopupSelecao.eTipoSelecao.Representante);

        // Abas
        var aba = new PaginaView(
            eModulo.RelatorioVendas,
            configuracoes,
            filtros);

        AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(aba));
    }

    /// <summary>
    /// Maps a count to label text: 0 gives an empty string, 1 gives the singular, and any other
    /// value, including a negative one, gives the plural.
    /// </summary>
    private static string GetDescricaoFromQuantidade(int quantidade, string singular, string plural) => quantidade switch { 0 => "", 1 => singular, _ => plural };

    /// <summary>
    /// The three client handlers differ only in which list supplies the Cliente filters. All of
    /// them open the composition report by client, from the permitted start up to the day.
    /// </summary>
    private void BotaoClientesNovos_Click(object sender, RoutedEventArgs e)
    {
        if (_virtualDatabase == null) return;

        // Filtros
        var filtros = ClientesNovos
            .Select(c => new Filtro(eTipo.Cliente, c.ID, c.Nome))
            .ToList();

        // Replaces any client filter already in the database with the selected clients and keeps
        // the other filter types.
        filtros.AddRange(_virtualDatabase.Filtros.Where(filtro => filtro.Tipo != eTipo.Cliente));

        // Configurações
        var configuracoes = new ConfiguracoesRelatorioComposicaoCarteira(eTipoRelatorio.Cliente);

        // Abas
        var aba = new PaginaView(
            eModulo.RelatorioAtividadeComposicaoCarteira,
            configuracoes,
            filtros,
            new Periodo(_virtualDatabase.PeriodoPermitido.Inicial, _data));

        AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(aba));
    }

    private void BotaoClientesRecuperados_Click(object sender, RoutedEventArgs e)
    {
        if (_virtualDatabase == null) return;

        // Filtros
        var filtros = ClientesRecuperados
            .Select(c => new Filtro(eTipo.Cliente, c.ID, c.Nome))
            .ToList();

        filtros.AddRange(_virtualDatabase.Filtros.Where(filtro => filtro.Tipo != eTipo.Cliente));

        // Configurações
        var configuracoes = new ConfiguracoesRelatorioComposicaoCarteira(eTipoRelatorio.Cliente);

        // Abas
        var aba = new PaginaView(
            eModulo.RelatorioAtividadeComposicaoCarteira,
            configuracoes,
            filtros,
            new Periodo(_virtualDatabase.PeriodoPermitido.Inicial, _data));

        AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(aba));
    }

    private void BotaoClientesInativos_Click(object sender, RoutedEventArgs e)
    {
        if (_virtualDatabase == null) return;

        // Filtros
        var filtros = ClientesInativos
            .Select(c => new Filtro(eTipo.Cliente, c.ID, c.Nome))
            .ToList();

        filtros.AddRange(_virtualDatabase.Filtros.Where(filtro => filtro.Tipo != eTipo.Cliente));

        // Configurações
        var configuracoes = new ConfiguracoesRelatorioComposicaoCarteira(eTipoRelatorio.Cliente);

        // Abas
        var aba = new PaginaView(
            eModulo.RelatorioAtividadeComposicaoCarteira,
            configuracoes,
            filtros,
            new Periodo(_virtualDatabase.PeriodoPermitido.Inicial, _data));

        AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(aba));
    }

    #endregion

    #region INotifyPropertyChanged

    /// <summary>
    /// Raised by every list setter and flag setter in this file, and bound to by the XAML.
    /// </summary>
    public event PropertyChangedEventHandler PropertyChanged;

    /// <summary>
    /// CallerMemberName fills in the calling property's name, so setters can call this with no
    /// argument.
    /// </summary>
    private void OnPropertyChanged([CallerMemberName] string? propertyName = null)
    {
        OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
    }

    /// <summary>
    /// Every notification passes through this method, so an override sees all of them.
    /// </summary>
    protected virtual void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
    {
        PropertyChanged?.Invoke(this, eventArgs);
    }

    #endregion

}
