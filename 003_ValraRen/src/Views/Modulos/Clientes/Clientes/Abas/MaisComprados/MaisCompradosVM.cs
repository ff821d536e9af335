/*
 * Shows, for one customer, a value ranking of the products or product characteristics that
 * customer bought. AtualizaAsync loads the customer's sale items and their distinct sales, builds
 * the list of selectable types with a formatted total for each, and picks the selected type.
 * CarregaTabela then turns the ranking into rows with a share of the total and the last purchase
 * date. After the first AtualizaAsync sets _iniciado, changing the type or the no-purchase flag
 * rebuilds the table, and changing the type also saves it to preferences. The rows can be exported
 * to Excel using the columns of the DataGrid given to the constructor.
 */
using System.ComponentModel;
using System.Data;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using PropertyChanged;
using Cyreren.Helpers;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.Views.Controls;
using ValraRen.Views.Modulos.Analise.TotaisDeVendas;
using ValraRen.VirtualDatabase.DataModel;
using Serilog;
using Views.Modulos.Clientes.Clientes.Abas.ProdutosRecomendados;
using Cliente = ValraRen.VirtualDatabase.DataModel.Cliente;

namespace Views.Modulos.Clientes.Clientes.Abas.MaisComprados;

public class MaisCompradosVM : INotifyPropertyChanged
{
    private List<Venda>? _vendas;
    private List<VendaProduto>? _vendasProdutos;
    /// <summary>
    /// Null until AtualizaAsync runs; GetNomePlanilha reads it only once Cliente is set, and
    /// AtualizaAsync sets both together.
    /// </summary>
    private Database _virtualDatabase;
    /// <summary>
    /// Stays false during the first AtualizaAsync, so setting TipoSelecionado there neither reloads
    /// the table through the change handler nor saves preferences.
    /// </summary>
    private bool _iniciado;
    private DataGrid _dataGrid;

    public event PropertyChangedEventHandler? PropertyChanged;

    public Database VirtualDatabase => _virtualDatabase;

    public List<ListaTipoItem> ListaTipo { get; private set; }
    public ListaTipoItem? TipoSelecionado { get; set; }
    public string GuidRadio { get; init; } = Guid.NewGuid().ToString();
    public IEnumerable<MaisCompradosLinha> ItensMaisComprados { get; private set; }
    public decimal ValorMaximo { get; private set; }

    public ColunaTotal NomeHeader { get; private set; }
    public ColunaTotal ValorHeader { get; private set; }
    public ColunaTotal PercentualHeader { get; private set; }
    public ColunaTotal UltimaCompraHeader { get; private set; }
    /// <summary>
    /// With no logged-in user, values are shown.
    /// </summary>
    public bool PossuiPermissaoValores { get; private set; } = SessionSettings.Usuario == null || SessionSettings.Usuario.PermiteVisualizarValor;
    public Cliente? Cliente { get; private set; }
    public bool ExibirItensSemCompras { get; set; }
    public bool PermiteCompartilhar { get; private set; } = SessionSettings.Usuario == null || SessionSettings.Usuario.PermiteExportar;
    /// <summary>
    /// Hands the export to the caller as a delegate that takes the target file path.
    /// </summary>
    public Func<string, Task> CreateExcelFile => SaveExcelFile;
    /// <summary>
    /// Recomputed on every read from the current customer and type.
    /// </summary>
    public string NomeModuloCompartilhamento => GetNomePlanilha(Cliente, TipoSelecionado);

    /// <summary>
    /// The PropertyChanged weaver calls this by naming convention when ExibirItensSemCompras
    /// changes.
    /// </summary>
    public void OnExibirItensSemComprasChanged()
    {
        if (!_iniciado) return;
        CarregaTabela();
    }

    public MaisCompradosVM(DataGrid dataGridControl)
    {
        _dataGrid = dataGridControl;
    }

    public void OnTipoSelecionadoChanged()
    {
        try
        {
            if (!_iniciado)
                return;

            CarregaTabela();
            // Runs only after the table loads, so a failed load shows the error box and does not
            // store the choice.
            SalvaSelecaoPreferencias();
        }
        catch (Exception e)
        {
            MessageBox.Show("Não foi possível carregas as informações", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
            Log.Error(e, "[Clientes: Mais comprados] Erro");
        }
    }

    public async Task AtualizaAsync(Database virtualDatabase, Cliente cliente)
    {
        Cliente = cliente;
        _virtualDatabase = virtualDatabase;

        // Runs on the thread pool, filtering sale items by the customer's ID and name.
        _vendasProdutos = await Task.Run(() => 
            _virtualDatabase.GetVendasProdutoFromFiltros(
                [new(Cyreren.Services.Model.eTipo.Cliente, cliente.ID, cliente.Nome!)]).ToList());

        // The join yields a sale once per matching item, so a sale with three items appears three
        // times until Distinct collapses the repeats.
        _vendas = virtualDatabase.Vendas.Join(_vendasProdutos, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => venda).Distinct().ToList();

        // The selection is captured before ListaTipo is rebuilt and then written back, so a
        // refresh keeps the current type.
        var tipoSelecionado = TipoSelecionado;

        // Only types the user may access and that belong to the product or product-characteristic
        // categories are listed, each with its total over this customer's sales.
        ListaTipo =
            ElementoFactory.GetElementos(virtualDatabase)
                .Where(tipo => tipo.PossuiAcesso && (tipo.CategoriaElemento == eCategoriaElemento.Produto || tipo.CategoriaElemento == eCategoriaElemento.CaracteristicaDeProduto))
                .Select(tipo => new ListaTipoItem()
                {
                    Tipo = tipo.TipoBanco!.Value,
                    Nome = tipo.NomePlural,
                    QuantidadeFormatada = tipo.FormatoTotal(tipo.GetTotal(_vendas, _vendasProdutos)),
                    Icone = tipo.Icone,
                }).ToList();

        TipoSelecionado = tipoSelecionado;

        if (_iniciado)
        {
            CarregaTabela();
        }
        else
        {
            var tipoInicial = Preferencias.GetPreferencias().Cliente_MaisComprados_TipoInicial;

            // Uses the saved type if it is in the list, or else the first item; the cast to
            // nullable makes an empty list yield null rather than a default struct.
            TipoSelecionado =
                ListaTipo.Any(x => x.Tipo == tipoInicial)
                    ? ListaTipo.FirstOrDefault(x => x.Tipo == tipoInicial)
                    : ListaTipo.Cast<ListaTipoItem?>().FirstOrDefault();

            CarregaTabela();
        }

        _iniciado = true;
    }

    private void CarregaTabela()
    {
        if (TipoSelecionado is null)
            return;

        var itensMaisComprados = RankingServices.GetRanking(
                SelecaoHelpers.GetTipoRelatorioFromTipoColuna(TipoSelecionado.Value.Tipo),
                ValraRen.Views.Controls.PopupSelecao.eTipoSelecao.Valor,
                _virtualDatabase,
                _vendas!,
                _vendasProdutos);

        // An empty ranking returns before Max, which would throw on an empty sequence, and before
        // the division by the total; the rows and headers keep their previous values.
        if (itensMaisComprados.Count == 0)
            return;

        ValorMaximo = itensMaisComprados.Max(x => (decimal)x.Item2);
        // Each share is the item's value over this sum, so values of 300 and 100 give a total of
        // 400 and shares of 0.75 and 0.25.
        var valorTotal = itensMaisComprados.Sum(x => (decimal)x.Item2);

        var elementoFiltro = ElementoFactory.GetElementoFiltro(TipoSelecionado.Value.Tipo, _virtualDatabase);

        var ultimaCompraPorElemento = elementoFiltro.GetVendasPorEntidade(_vendas!, _vendasProdutos);

        var _itensMaisComprados =
            itensMaisComprados.Select(x =>
            {
                // Takes the latest Emissao among that entity's sales for this customer, and
                // ToDateTime(default) places it at midnight.
                var ultimaCompra = ultimaCompraPorElemento[x.Item1].Max(d => d.Emissao);

                return new MaisCompradosLinha() //Query que traz o nome e última data de compra
                {
                    ID = x.Item1.ID,
                    Nome = x.Item1.Nome,
                    Valor = (decimal)x.Item2,
                    Percentual = Convert.ToSingle((decimal)x.Item2 / valorTotal),
                    UltimaCompra = ultimaCompra,
                    DescricaoUltimaCompra = DateTimeHelpers.GetEllapsedTimeDescription(ultimaCompra.ToDateTime(default))
                };
            }).ToList();

        // Adds a zero row for each entity that is absent from the ranking; these rows keep ID 0
        // and have no last purchase.
        var itensSemCompra =
            ExibirItensSemCompras
                ? elementoFiltro.GetEntidades(true).Where(x => !_itensMaisComprados.Any(y => y.ID == x.ID)).Select(x => new MaisCompradosLinha()
                {
                    Nome = x.Nome,
                    Valor = 0,
                    Percentual = 0,
                    UltimaCompra = null,
                    DescricaoUltimaCompra = "",
                })
                : new List<MaisCompradosLinha>();

        // Union is deferred and removes rows that are equal field by field, so the sequence is
        // evaluated again on each enumeration, such as binding or export.
        ItensMaisComprados = _itensMaisComprados.Union(itensSemCompra);

        // The headers are rebuilt on each load so the name column takes the singular name of the
        // selected type.
        NomeHeader = new ColunaTotal(elementoFiltro.NomeSingular, "");
        ValorHeader = new ColunaTotal("Valor", "", eEstiloTotalColuna.Dinheiro, eCorDestaque.Valor);
        PercentualHeader = new ColunaTotal("% do total", "", eEstiloTotalColuna.Texto, eCorDestaque.Valor);
        UltimaCompraHeader = new ColunaTotal("Última compra", "", eEstiloTotalColuna.Numerico, eCorDestaque.KPI);

        Console.WriteLine("[Mais comprados]: Tabela carregada");
    }

    private void SalvaSelecaoPreferencias()
    {
        if (TipoSelecionado == null)
            return;

        var preferencias = Preferencias.GetPreferencias();
        preferencias.Cliente_MaisComprados_TipoInicial = TipoSelecionado.Value.Tipo;
        preferencias.Salvar();
    }

    private async Task SaveExcelFile(string caminho)
    {
        // Export requires the DataGrid from the constructor, whose columns shape the table.
        ArgumentNullException.ThrowIfNull(_dataGrid, "_dataGrid");

        using var dataTable = _dataGrid.ToDataTable<MaisCompradosLinha>(ItensMaisComprados.ToList());

        await ExcelHelpers.SaveExcelFileAsync(dataTable, caminho);
    }

    /// <summary>
    /// Falls back to a generic title when there is no customer or type, or when the type is not
    /// found; otherwise a masculine type gives "comprados" and any other gives "compradas",
    /// followed by the quoted customer name.
    /// </summary>
    private string GetNomePlanilha(Cliente? cliente, ListaTipoItem? tipoSelecionado)
    {
        if (cliente is null || tipoSelecionado is null)
            return "Itens mais comprados pelo cliente";

        var tipo = _virtualDatabase.Tipos.FirstOrDefault(x => x.TipoColuna == tipoSelecionado.Value.Tipo);

        if (tipo is null)
            return "Itens mais comprados pelo cliente";

        return $"{tipo.DescricaoPlural} mais {(tipo.Genero is Cyreren.Services.Model.eGenero.Masculino ? "comprados" : "compradas")} por \"{cliente.Nome}\"";
    }
}

/// <summary>
/// One grid row, for either a ranked item or an item with no purchases.
/// </summary>
public struct MaisCompradosLinha
{
    public int ID { get; set; }
    public required string Nome { get; set; }
    public decimal Valor { get; set; }

    /// <summary>
    /// Campo [0 - 1] representa o percentual de participação deste item no total
    /// </summary>
    public float Percentual { get; set; }
    /// <summary>
    /// Null for items with no purchases.
    /// </summary>
    public DateOnly? UltimaCompra { get; set; }
    public required string DescricaoUltimaCompra { get; set; }
}
