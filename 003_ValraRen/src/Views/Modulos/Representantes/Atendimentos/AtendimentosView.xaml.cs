/*
 * Shows per-representative service statistics from a VirtualDatabase in a WPF DataGrid, with a
 * total or summary value for each column header. The constructor stores the database and the
 * export permission, and the Loaded handler calls Atualiza. Atualiza builds the rows through
 * ItemLista.Lista, sorts them, computes the column totals in FormataColunas and wraps the rows in
 * a collection view. A search filters that view and recomputes the totals over the visible rows,
 * and a row selection feeds the side panel and raises quick-filter events. Clicking a
 * representative view opens a new tab, and the side panel's visibility is saved to the preferences
 * on unload.
 */
using ValraRen.Model;
using ValraRen.Storages;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls;
using ValraRen.Views.Modulos.Representantes.Atendimentos.PainelAtendimentos;
using ValraRen.Views.Pagina;
using Cyreren.Helpers.Extensions;
using Cyreren.Services;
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
using System.Windows.Media;
using ValraRen.Services;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using Serilog;
using eModulo = ValraRen.Model.eModulo;
using eTipo = Cyreren.Services.Model.eTipo;
using Preferencias = ValraRen.Services.Preferencias;
using Cyreren.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Helpers;

namespace ValraRen.Views.Modulos.Representantes.Atendimentos;

public partial class AtendimentosView : UserControl, IModulo, IDisposable, INotifyPropertyChanged
{
    /// <summary>
    /// The setter also raises a change for PossuiResultado, because that property is computed from
    /// this database and bindings would otherwise keep a stale value.
    /// </summary>
    public VirtualDatabase.DataModel.Database VirtualDatabase
    {
        get;
        private set
        {
            if (Equals(field, value))
                return;
            
            field = value;
            OnPropertyChanged(nameof(PossuiResultado));
            OnPropertyChanged();
        }
    }
    
    /// <summary>
    /// Holds the full list sorted by Atualiza. SaveExcel exports this list, not the search-filtered
    /// view.
    /// </summary>
    public List<ItemLista> Lista
    {
        get;
        set
        {
            if (Equals(field, value))
                return;
            
            field = value;
            OnPropertyChanged();
        }
    } = new();

    /// <summary>
    /// Default collection view over Lista, recreated on each Atualiza. Busca_BuscaAtualizada sets
    /// its Filter to apply the search.
    /// </summary>
    public ICollectionView? ListaView
    {
        get;
        set
        {
            if (Equals(field, value))
                return;
            
            field = value;
            OnPropertyChanged();
        }
    }
    
    public DataGridClipboardCopyMode TipoCopiaDatagrid
    {
        get;
        set
        {
            if (field == value)
                return;
            
            field = value;
            OnPropertyChanged();
        }
    }

    public bool ColunaPercentualVisivel
    {
        get;
        set
        {
            if (field == value)
                return;
            
            field = value;
            OnPropertyChanged();
        }
    }

    public bool DataGridVisivel
    {
        get;
        set
        {
            if (field == value)
                return;
            
            field = value;
            OnPropertyChanged();
        }
    }

    public bool BuscaVisivel
    {
        get;
        set
        {
            if (field == value)
                return;
            
            field = value;
            OnPropertyChanged();
        }
    }
    
    /// <summary>
    /// Copied from VirtualDatabase.PossuiValor when the control loads.
    /// </summary>
    public bool PossuiPermissaoValor
    {
        get;
        private set
        {
            if (field == value)
                return;
            
            field = value;
            OnPropertyChanged();
        }
    }

    public bool PainelInformacoesVisivel
    {
        get;
        set
        {
            if (field == value)
                return;
            
            field = value;
            OnPropertyChanged();
        }
    }
    
    /// <summary>
    /// Rebuilt with a new instance on every grid selection change, so the panel is notified even
    /// when the same rows are selected again.
    /// </summary>
    public PainelAtendimentosControlParams PainelParametros
    {
        get;
        private set
        {
            if (Equals(field, value))
                return;
            
            field = value;
            OnPropertyChanged();
        }
    }

    public bool PermiteCompartilhar
    {
        get;
        private set
        {
            if (field == value)
                return;
            
            field = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Exposes SaveExcel as a delegate so callers can supply the target path.
    /// </summary>
    public Func<string, Task> CreateExcelFile => SaveExcel;

    /// <summary>
    /// The null-conditional call makes copying do nothing while the grid does not exist yet.
    /// </summary>
    public Action CopiarConteudo => () => dataGrid?.Copiar();
    
    public string NomeModuloCompartilhamento => "Atendimentos por Representante";
    
    public ColunaTotal ColunaRepresentante
    {
        get;
        private set
        {
            if (Equals(field, value))
                return;
            
            field = value;
            OnPropertyChanged();
        }
    }
    
    public ColunaTotal ColunaClientesAtendidos
    {
        get;
        private set
        {
            if (Equals(field, value))
                return;
            
            field = value;
            OnPropertyChanged();
        }
    }
    
    public ColunaTotal ColunaClientesAbertos
    {
        get;
        private set
        {
            if (Equals(field, value))
                return;
            
            field = value;
            OnPropertyChanged();
        }
    }
    
    public ColunaTotal ColunaValorTotal
    {
        get;
        private set
        {
            if (Equals(field, value))
                return;
            
            field = value;
            OnPropertyChanged();
        }
    }
    
    public ColunaTotal ColunaTicketMedio
    {
        get;
        private set
        {
            if (Equals(field, value))
                return;
            
            field = value;
            OnPropertyChanged();
        }
    }
    
    public ColunaTotal ColunaPedidos
    {
        get;
        private set
        {
            if (Equals(field, value))
                return;
            
            field = value;
            OnPropertyChanged();
        }
    }
    
    public ColunaTotal ColunaProdutosPorAtendimento
    {
        get;
        private set
        {
            if (Equals(field, value))
                return;
            
            field = value;
            OnPropertyChanged();
        }
    }
    
    public ColunaTotal ColunaClientesNaUltimaSemana
    {
        get;
        private set
        {
            if (Equals(field, value))
                return;
            
            field = value;
            OnPropertyChanged();
        }
    }
    
    public ColunaTotal ColunaClientesNoUltimoMes
    {
        get;
        private set
        {
            if (Equals(field, value))
                return;
            
            field = value;
            OnPropertyChanged();
        }
    }
    
    public ColunaTotal ColunaDataUltimoAtendimento
    {
        get;
        private set
        {
            if (Equals(field, value))
                return;
            
            field = value;
            OnPropertyChanged();
        }
    }
    
    /// <summary>
    /// AdicionarAba is raised by VisaoRepresentante_Clicado and is also forwarded from the side
    /// panel's own AdicionarAba event.
    /// </summary>
    public event EventHandler<AdicionarAbaEventArgs>? AdicionarAba;
    public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosRapidosAlterados;
    public event EventHandler<DataSelecionadaRelatorioEventArgs>? DataSelecionada;
    public event PropertyChangedEventHandler? PropertyChanged;
    public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosSelecionadosAlterados;
    public event EventHandler? DadosAtualizados;
    public event EventHandler<NavegarModuloEventArgs>? NavegarParaModulo;

    public eModulo TipoModulo => eModulo.Atendimentos;
    
    public string Nome => "Atendimentos";
    
    public ImageSource Icone => (ImageSource)FindResource("IconeMenuAtendimentos");
    
    public bool PermiteFiltros => true;
    
    public bool TelaCheia
    {
        get;
        set
        {
            if (field == value)
                return;

            field = value;
            OnPropertyChanged();
        }
    }
    
    public bool EstaProcessando
    {
        get;
        set
        {
            if (field == value)
                return;
            
            field = value;
            OnPropertyChanged();
        }
    }
    
    public bool PermiteBusca => false;
    
    public bool PermiteData => true;
    
    /// <summary>
    /// Starts as true so the control shows its loading state until the first Atualiza finishes.
    /// </summary>
    public bool Carregando
    {
        get;
        set
        {
            if (field == value)
                return;
            
            field = value;
            OnPropertyChanged();
        }
    } = true;

    public bool TelaGrande
    {
        get;
        set
        {
            if (field == value)
                return;

            field = value;
            OnPropertyChanged();
        }
    }
    
    /// <summary>
    /// Reports true when no database is set, and otherwise only when there is at least one sale.
    /// </summary>
    public bool PossuiResultado => VirtualDatabase == null || VirtualDatabase.Vendas.Any();
    
    public double LarguraMinimaTelaGrande
    {
        get;
        set
        {
            if (field == value)
                return;

            field = value;
            OnPropertyChanged();
        }
    } = 800;

    /// <summary>
    /// When exporting is not allowed, clipboard copying in the grid is turned off and
    /// PermiteCompartilhar is set to false. The panel visibility is restored from the saved
    /// preferences.
    /// </summary>
    public AtendimentosView(VirtualDatabase.DataModel.Database database, bool permiteExportar)
    {
        InitializeComponent();
        VirtualDatabase = database;

        PermiteCompartilhar = permiteExportar;

        if (!permiteExportar)
            dataGrid.ClipboardCopyMode = DataGridClipboardCopyMode.None;
        
        PainelInformacoesVisivel = Preferencias.GetPreferencias().Atendimentos_PainelInformacoesVisivel;
    }

    /// <summary>
    /// An async void event handler. The catch logs any failure from Atualiza so the exception does
    /// not leave the handler. Telemetry is recorded only after a successful load.
    /// </summary>
    private async void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
        Log.Information("[Atendimentos]: Iniciando...");

        try
        {
            PossuiPermissaoValor = VirtualDatabase.PossuiValor;

            await Atualiza();
            
            TelemetriaStorage.RegistrarEvento("Atendimentos");
            
            Log.Information("[Atendimentos]: Carregado com sucesso");
        }
        catch (Exception exception)
        {
            Log.Error(exception, "[Atendimentos]: Erro");
        }
        
    }
    
    /// <summary>
    /// Rebuilds the rows and the column totals from VirtualDatabase and resets the grid and search
    /// state.
    /// </summary>
    public async Task Atualiza()
    {
        Carregando = true;

        var desconsiderarDevolucoes = Preferencias.GetPreferencias().DesconsiderarDevolucoes;
        
        try
        {
            try 
            {
                var lista = await ItemLista.Lista(VirtualDatabase);
            
                // Sorting runs on the thread pool, and the collection expression turns the result
                // into a new List. Rows with the most attended clients come first.
                Lista = await Task.Run<List<ItemLista>>(() => [.. lista.OrderByDescending(x => x.ClientesAtendidos)]);

                // buscaAplicada is false here, so the database-wide client counts are shown.
                FormataColunas(Lista, buscaAplicada: false);
            
                // A new List gets a new default view, so a search filter set on the previous view
                // is not carried over after a refresh.
                ListaView = CollectionViewSource.GetDefaultView(Lista);

                DataGridVisivel = true;
                BuscaVisivel = false;
            }
            catch
            {
                throw;
            }
        }
        finally
        {
            // Runs even when loading throws, so the loading indicator is always cleared.
            Carregando = false;
        }
    }

    /// <summary>
    /// Builds the ColunaTotal header for each column. Sums and counts come from the rows passed in,
    /// which is either the full list or the search-filtered view.
    /// </summary>
    private void FormataColunas(IEnumerable<ItemLista> lista, bool buscaAplicada)
    {
        if (VirtualDatabase == null)
            return;

        // This count covers every client in the database, not only the listed representatives, so
        // it is replaced by 0 under a search. Zero is shown as "-".
        var clientesAtendidos = buscaAplicada 
            ? 0 
            : VirtualDatabase.Clientes.Count();

        // Both sums cover only the rows passed in. The ticket average and products-per-order
        // columns below are derived from them.
        var valorTotal = lista.Sum(x => x.ValorTotal);
        var pedidos = lista.Sum(x => x.Pedidos);
        
        ColunaRepresentante = new ColunaTotal("Representante", lista.Count().DescricaoTotal("representante", "representantes"), eEstiloTotalColuna.Texto, eCorDestaque.Neutro, "Nome do representante");
        ColunaClientesAtendidos = new ColunaTotal("Clientes atendidos", clientesAtendidos == 0 ? "-" : clientesAtendidos.DescricaoTotal("cliente", "clientes"), eEstiloTotalColuna.Numerico, eCorDestaque.Valor, "Quantidade de clientes que realizaram ao menos uma compra com o representante no periodo");
        ColunaClientesAbertos = new ColunaTotal("Clientes abertos", lista.Sum(x => x.ClientesAbertos).DescricaoTotal("cliente aberto", "clientes abertos"), eEstiloTotalColuna.Numerico, eCorDestaque.Valor, "Quantidade de clientes em que a primeira compra foi realizada com esse representante");
        ColunaValorTotal = new ColunaTotal("Valor total", valorTotal.ToString("C"), eEstiloTotalColuna.Numerico, eCorDestaque.Valor, "Valor total em vendas realizadas no período");
        ColunaPedidos = new ColunaTotal("Pedidos", pedidos.DescricaoTotal("pedido", "pedidos"), eEstiloTotalColuna.Numerico, eCorDestaque.Valor, "Quantidade total de pedidos realizados pelo representante");
        ColunaTicketMedio = new ColunaTotal("Ticket médio", CalculadoraKPI.TicketMedio(valorTotal, pedidos).ToString("C"), eEstiloTotalColuna.Numerico, eCorDestaque.KPI, "Valor médio de cada pedido realizado pelo representante no periodo");
        // The products-per-order total is computed from the whole VirtualDatabase together with
        // the order count of the given rows.
        ColunaProdutosPorAtendimento = new ColunaTotal("Produtos por atendimento", CalculadoraKPI.SKUsPorPedido(VirtualDatabase, pedidos).ToString("N1"), eEstiloTotalColuna.Numerico, eCorDestaque.KPI, "Também conhecida como \"Mix de Produtos\", é a quantidade média de produtos diferentes em cada pedido");

        // The window starts seven days before DataFinalSelecionada. Only the lower bound is
        // checked against each sale's Emissao.
        var ultimaSemana = new Periodo(VirtualDatabase.DataFinalSelecionada.AddDays(-7), VirtualDatabase.DataFinalSelecionada);
        
        // Counts distinct ClienteID values among sales on or after the start of the window. Like
        // the attended-clients total, it is forced to 0 under a search.
        var clientesNaUltimaSemana = buscaAplicada
            ? 0
            : VirtualDatabase.Vendas.Where(x => x.Emissao >= ultimaSemana.Inicial).Select(x => x.ClienteID).Distinct().Count();
        
        // A zero count is shown as "-", otherwise the count is formatted with N0. The tooltip
        // includes the period text.
        ColunaClientesNaUltimaSemana = new ColunaTotal("Clientes nos últimos 7 dias", clientesNaUltimaSemana == 0 ? "-" : $"{clientesNaUltimaSemana:N0}", eEstiloTotalColuna.Numerico, eCorDestaque.KPI, $"Quantidade de clientes atendidos de {ultimaSemana}");

        // Same rule as the weekly window, using 30 days before DataFinalSelecionada.
        var ultimoMes = new Periodo(VirtualDatabase.DataFinalSelecionada.AddDays(-30), VirtualDatabase.DataFinalSelecionada);

        var clientesNoUltimoMes = buscaAplicada
            ? 0
            : VirtualDatabase.Vendas.Where(x => x.Emissao >= ultimoMes.Inicial).Select(x => x.ClienteID).Distinct().Count();
        
        ColunaClientesNoUltimoMes = new ColunaTotal("Clientes nos últimos 30 dias", clientesNoUltimoMes == 0 ? "-" : $"{clientesNoUltimoMes:N0}", eEstiloTotalColuna.Numerico, eCorDestaque.KPI, $"Quantidade de clientes atendidos de {ultimoMes}");

        // This header total is always "-". Only the per-row values carry the last-attendance
        // information.
        ColunaDataUltimoAtendimento = new ColunaTotal("Último atendimento", "-", eEstiloTotalColuna.Numerico, eCorDestaque.Informacao, "Há quanto tempo ocorreu a última venda do representante");
    }

    public void Dispose()
    {
    }
    
    /// <summary>
    /// Throws when the grid does not exist. Otherwise it converts the grid columns and Lista into a
    /// DataTable, writes it to the given path and disposes the table.
    /// </summary>
    private async Task SaveExcel(string caminho)
    {
        ArgumentNullException.ThrowIfNull(dataGrid, nameof(dataGrid));

        using var dataTable = dataGrid.ToDataTable(Lista);
        
        await ExcelHelpers.SaveExcelFileAsync(dataTable, caminho);
    }
    
    /// <summary>
    /// Cast assumes every selected item is an ItemLista. The panel receives the selected rows
    /// together with the database.
    /// </summary>
    private void dataGrid_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {
        var atendimentosSelecionados = dataGrid.SelectedItems.Cast<ItemLista>().ToList();
        
        PainelParametros = new PainelAtendimentosControlParams
        {
            AtendimentosSelecionados = atendimentosSelecionados,
            VirtualDatabase = VirtualDatabase
        };
        
        AlterarFiltrosAtuaisPara(atendimentosSelecionados);
    }

    /// <summary>
    /// Turns each selected row into a Representante filter that carries its ID and name.
    /// </summary>
    private void AlterarFiltrosAtuaisPara(List<ItemLista> atendimentosSelecionados)
    {
        var filtros = atendimentosSelecionados
            .Select(item => new Cyreren.Services.Model.Filtro(eTipo.Representante, item.RepresentanteID, item.Representante))
            .ToList();
        
        // An empty selection raises no event, so clearing the selection leaves the last quick
        // filters in place.
        if (filtros.Count == 0)
            return;

        FiltrosRapidosAlterados?.Invoke(this, new FiltrosSelecionadosRelatorioEventArgs(filtros));
    }
    
    /// <summary>
    /// Does nothing until Atualiza has created the view.
    /// </summary>
    private void Busca_BuscaAtualizada(object sender, EventArgs e)
    {
        if (ListaView == null)
            return;
        
        var busca = new BuscaHelper(Busca.Valor);
        
        // Items that are not ItemLista stay visible. Rows are matched by their representative name
        // only.
        ListaView.Filter = item =>
        {
            if (item is not ItemLista auditoria)
                return true;

            return busca.EhVisivel([auditoria.Representante]);
        };

        // A blank or whitespace search counts as no search, which brings back the database-wide
        // counts in the headers.
        var buscaAplicada = !string.IsNullOrWhiteSpace(Busca.Valor);
        
        // Enumerating the view yields only the rows that pass the new filter, so the totals follow
        // what is shown.
        var lista = ListaView.Cast<ItemLista>();
        
        FormataColunas(lista, buscaAplicada);
    }

    private void Busca_BuscaFechada(object sender, EventArgs e)
    {
        BuscaVisivel = false;
    }
    
    private void PainelAtendimentoControl_BotaoFecharClicado(object sender, EventArgs e)
    {
        PainelInformacoesVisivel = false;
    }
    
    /// <summary>
    /// Saves the current panel visibility so the next constructor can restore it.
    /// </summary>
    private void UserControl_Unloaded(object sender, RoutedEventArgs e)
    {
        var preferencias = Preferencias.GetPreferencias();
        
        preferencias.Atendimentos_PainelInformacoesVisivel = PainelInformacoesVisivel;
        
        preferencias.Salvar();
    }
    
    /// <summary>
    /// Opens a Representantes page in a new tab, with the current filters and period and with the
    /// chosen representatives.
    /// </summary>
    private void VisaoRepresentante_Clicado(object sender, VisaoRepresentanteClicadoEventArgs e)
    {
        // Copies the current filters and removes every Representante filter, so the selected
        // representatives replace the old ones instead of being added to them.
        List<Cyreren.Services.Model.Filtro> filtros = [.. VirtualDatabase.Filtros];
        
        filtros.RemoveAll(x => x.Tipo == eTipo.Representante);
        
        
        List<Cyreren.Services.Model.Filtro> filtrosRepresentantes = [.. VirtualDatabase.TodosRepresentantes
            .Where(x => e.RepresentantesIDs.Contains(x.ID))
            .Select(x => new Cyreren.Services.Model.Filtro(eTipo.Representante, x.ID, x.Nome))];

        filtros.AddRange(filtrosRepresentantes);

        var periodo = VirtualDatabase.PeriodoSelecionado;
        
        PaginaView pagina = new(eModulo.Representantes, null, filtros, periodo);
        
        AdicionarAba?.Invoke(this, new AdicionarAbaEventArgs(pagina));
    }
    
    /// <summary>
    /// Passes the panel's new-tab request on to this control's own listeners unchanged.
    /// </summary>
    private void PainelAtendimentosControl_AdicionarAba(object sender, AdicionarAbaEventArgs e)
    {
        AdicionarAba?.Invoke(this, e);
    }

    /// <summary>
    /// CallerMemberName fills in the name of the calling property, so setters can call this without
    /// passing an argument.
    /// </summary>
    protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }
}
