/*
 * Shows clients scored by the intelligent assessment service in a grid and provides the
 * IRelatorioAvaliacao operations over them. Atualiza asks the service for per-client scores from
 * the virtual database, turns each result into an ItemListaInteligente, sorts the rows, rebuilds
 * the column headers and creates the collection view. Busca later filters that view by client
 * name. Every property setter goes through one shared helper, so the XAML bindings see changes to
 * the list, view, headers and loading flag. Grid selection is reported as Cliente objects through
 * ClientesSelecionados.
 */
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Services;
using ValraRen.Services.AvaliacaoInteligente;
using ValraRen.Views.Controls;
using ValraRen.Views.Modulos.Clientes.Avaliacao.Relatorios;
using ValraRen.VirtualDatabase.DataModel;
using Serilog;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using Views.Modulos.Clientes.Clientes.Abas.VisaoGeral.Avaliacao;


namespace ValraRen.Views.Modulos.Clientes.Avaliacao.Relatorios.Inteligente;
/// <summary>
/// Interação lógica para Inteligente.xaml
/// </summary>
public partial class Inteligente : UserControl, INotifyPropertyChanged, IRelatorioAvaliacao
{
    /// <summary>
    /// Read once in the constructor; when it is false, CopiarDataGrid does nothing.
    /// </summary>
    private readonly bool _permiteCompartilhar;

    private List<ItemListaInteligente> _lista = new();
    private ICollectionView _listaView;
    private bool _carregando;
    private Database _virtualDatabase;
    /// <summary>
    /// FormataColunas replaces these header objects with new instances instead of changing them, so
    /// each change reaches the bindings through PropertyChanged.
    /// </summary>
    private ColunaTotal _entidadeHeader;
    private ColunaTotal _avaliacaoGeralHeader;
    private ColunaTotal _ultimaCompraHeader;
    private ColunaTotal _ticketMedioHeader;
    private ColunaTotal _frequenciaHeader;
    private ColunaTotal _crescimentoHeader;
    private ColunaTotal _mixDeProdutosHeader;

    public event EventHandler<ClientesSelecionadosEventArgs> ClientesSelecionados;

    public event PropertyChangedEventHandler PropertyChanged;


    public List<ItemListaInteligente> Lista { get => _lista; set => OnPropertyChanged(ref _lista, value); }

    public ICollectionView ListaView { get => _listaView; private set => OnPropertyChanged(ref _listaView, value); }

    public bool Carregando { get => _carregando; private set => OnPropertyChanged(ref _carregando, value); }

    public Database VirtualDatabase { get => _virtualDatabase; init => OnPropertyChanged(ref _virtualDatabase, value); }

    public ColunaTotal EntidadeHeader { get => _entidadeHeader; private set => OnPropertyChanged(ref _entidadeHeader, value); }
    public ColunaTotal AvaliacaoGeralHeader { get => _avaliacaoGeralHeader; private set => OnPropertyChanged(ref _avaliacaoGeralHeader, value); }
    public ColunaTotal UltimaCompraHeader { get => _ultimaCompraHeader; private set => OnPropertyChanged(ref _ultimaCompraHeader, value); }
    public ColunaTotal TicketMedioHeader { get => _ticketMedioHeader; private set => OnPropertyChanged(ref _ticketMedioHeader, value); }
    public ColunaTotal FrequenciaHeader { get => _frequenciaHeader; private set => OnPropertyChanged(ref _frequenciaHeader, value); }
    public ColunaTotal CrescimentoHeader { get => _crescimentoHeader; private set => OnPropertyChanged(ref _crescimentoHeader, value); }
    public ColunaTotal MixDeProdutosHeader { get => _mixDeProdutosHeader; private set => OnPropertyChanged(ref _mixDeProdutosHeader, value); }

    public Inteligente(RelatorioAvaliacaoParams options)
    {

        // Assigned before InitializeComponent, so the database is already in place when the XAML
        // is loaded; the init accessor allows this only during construction.
        VirtualDatabase = options.VirtualDatabase;
        _permiteCompartilhar = options.PermiteCompartilhar;
        InitializeComponent();
    }
    public async Task Atualiza()

    {
        // Without a loaded database nothing is queried, and the current list, view and headers
        // stay as they are.
        if (!VirtualDatabase.PossuiValor) return;
        // Carregando is set back to false in the finally block, even when the service call throws.
        Carregando = true;
        try
        {
            var resultados = await AvaliacaoInteligenteService.GetAvaliacaoClientesAsync(
                    VirtualDatabase,
                    ConfiguracoesAtividade.GetFromPreferences()
                );

            // Each result pairs an entity with its scores keyed by assessment type, and each of
            // the five lookups must find its type. The overall rating and the loss chance are
            // given constant values here instead of being read from the results. Sorting uses the
            // default comparer of Entidade.
            Lista = resultados.Select(clienteAvaliacao => new ItemListaInteligente
            {
                Entidade = clienteAvaliacao.Key,
                AvaliacaoGeral = new()
                {
                    Nota = Nota.UmaEstrela,
                    Descricao = ""
                },

                ChanceDePerda = 0,
                UltimaCompra = NotaComDescricao.FromAvaliacaoItem(clienteAvaliacao.Value[eTipoAvaliacaoInteligente.UltimaCompra]),
                TicketMedio = NotaComDescricao.FromAvaliacaoItem(clienteAvaliacao.Value[eTipoAvaliacaoInteligente.TicketMedio]),
                Frequencia = NotaComDescricao.FromAvaliacaoItem(clienteAvaliacao.Value[eTipoAvaliacaoInteligente.Frequencia]),
                Crescimento = NotaComDescricao.FromAvaliacaoItem(clienteAvaliacao.Value[eTipoAvaliacaoInteligente.Crescimento]),
                MixDeProdutos = NotaComDescricao.FromAvaliacaoItem(clienteAvaliacao.Value[eTipoAvaliacaoInteligente.MixDeProdutos]),
            })
            .OrderBy(x => x.Entidade)
            .ToList();
            // Headers are built from the full client count; Busca redoes this with the filtered
            // count.
            FormataColunas(Lista.Count);
            // A new list gets a new default view, so a filter set by an earlier Busca does not
            // carry over and has to be applied again.
            ListaView = CollectionViewSource.GetDefaultView(Lista);
        }
        catch
        {
            throw;
        }
        finally
        {
            Carregando = false;
        }
    }
    public void CopiarDataGrid()
    {
        if (!_permiteCompartilhar) return;
        dataGrid.Copiar();
    }
    public async Task SaveExcel(string caminho)
    {
        ArgumentNullException.ThrowIfNull(dataGrid, nameof(dataGrid));
        // The table is built from Lista, not from the filtered view, with GetConteudoParaExcel
        // passed along. The using declaration disposes it after the file has been written.
        using var dataTable = dataGrid.ToDataTable(Lista, GetConteudoParaExcel);
        await ExcelHelpers.SaveExcelFileAsync(dataTable, caminho);
    }
    private object GetConteudoParaExcel(ItemListaInteligente item, string path)
    {
        return path switch
        {

            _ => null
        };
    }

    private void dataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        // Each selected row's Entidade is cast to Cliente, so this throws if a row holds any other
        // kind of entity.
        var selecionados = dataGrid
            .SelectedItems.Cast<ItemListaInteligente>()
            .Select(item => (Cliente)item.Entidade)
            .ToArray();
        // The event is raised only when at least one row is selected, so clearing the selection
        // sends nothing.
        if (ClientesSelecionados is not null && selecionados.Any())
            ClientesSelecionados(this, new ClientesSelecionadosEventArgs(selecionados));
    }
    private void FormataColunas(int quantidadeClientes)
    {
        // A count of 1 gives the formatted number followed by "cliente"; any other count, 0
        // included, is followed by "clientes". The other columns get empty text totals with KPI
        // highlighting.
        EntidadeHeader = new ColunaTotal("Cliente", $"{quantidadeClientes.FormatAsNumeric()} {(quantidadeClientes == 1 ? "cliente" : "clientes")}");
        AvaliacaoGeralHeader = new ColunaTotal("Avaliação Geral", "", eEstiloTotalColuna.Texto, eCorDestaque.KPI);
        UltimaCompraHeader = new ColunaTotal("Última compra", "", eEstiloTotalColuna.Texto,eCorDestaque.KPI);
        TicketMedioHeader = new ColunaTotal("Ticket Médio", "", eEstiloTotalColuna.Texto, eCorDestaque.KPI);
        FrequenciaHeader = new ColunaTotal("Frequencia", "", eEstiloTotalColuna.Texto,eCorDestaque.KPI);
        CrescimentoHeader = new ColunaTotal("Crescimento", "", eEstiloTotalColuna.Texto, eCorDestaque.KPI);
        MixDeProdutosHeader = new ColunaTotal("Mix de Produtos", "", eEstiloTotalColuna.Texto, eCorDestaque.KPI);
    }

    public void Busca(string valor)
    {
        // Before the first successful Atualiza there is no view to filter, so the search is
        // ignored.
        if (ListaView is null)
            return;
        var busca = new BuscaHelper(valor);
        // The new filter replaces any earlier one. Rows that are not ItemListaInteligente stay
        // visible, and the rest are matched on the entity name by BuscaHelper.
        ListaView.Filter = item =>
        {
            ItemListaInteligente objeto;
            if (item is ItemListaInteligente listaInteligente)
                objeto = listaInteligente;
            else
                return true;
            return busca.EhVisivel(objeto.Entidade.Nome);
        };
        // Enumerating the view yields only rows that pass the filter, and that count becomes the
        // client header total.
        var quantidade = ListaView.Cast<object>().Count();
        FormataColunas(quantidade);
    }

    private void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
        Log.Information("[Avaliação Inteligente]: Iniciada");
    }

    private void OnPropertyChanged<T>(ref T campo, T valor, [CallerMemberName] string propertyName = null)
    {
        // Equal values raise no event, so assigning the same list or header object again causes no
        // rebinding.
        if (Equals(campo, valor)) return;
        campo = valor;
        // CallerMemberName supplies propertyName, so when this is called from a setter it carries
        // that property's name.
        OnPropertyChanged(propertyName);
    }

    protected void OnPropertyChanged([CallerMemberName] string propertyName = null)
    {
        OnPropertyChanged(new PropertyChangedEventArgs(propertyName));
    }

    protected virtual void OnPropertyChanged(PropertyChangedEventArgs eventArgs)
    {
        PropertyChanged?.Invoke(this, eventArgs);
    }
}
