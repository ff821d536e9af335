/*
 * Shows a ranking table for one selection type and one value type, computed over the sales that
 * match the current filters. Changes to VirtualDatabase, TipoSelecao or TipoValor rebuild the
 * selection and value elements, then go through SelecaoAlterada, which refreshes the table and
 * saves preferences. Those changes are ignored until the Loaded handler has run its own first
 * refresh and set _carregado. Atualiza fills the header totals and the row list. Selecting rows
 * merges each row's filters with the incoming Filtros and raises ItemSelecionado.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Dynamic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using ValraRen.Helpers;
using ValraRen.Helpers.Extensions;
using ValraRen.Model;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Storages;
using ValraRen.Views.Controls;
using ValraRen.Views.Controls.PopupSelecao;
using Serilog;

namespace ValraRen.Views.Modulos.Analise.Funil.Tabela;

public partial class TabelaControl : UserControl, INotifyPropertyChanged
{

    #region Dependency properties

    /// <summary>
    /// All three of VirtualDatabase, TipoSelecao and TipoValor share OnTipoSelecaoChanged, so
    /// changing any of them rebuilds both elements and refreshes the table.
    /// </summary>
    public static readonly DependencyProperty VirtualDatabaseProperty =
        DependencyProperty.Register("VirtualDatabase", typeof(VirtualDatabase.DataModel.Database), typeof(TabelaControl), new FrameworkPropertyMetadata(default(VirtualDatabase.DataModel.Database), OnTipoSelecaoChanged));

    public VirtualDatabase.DataModel.Database VirtualDatabase
    {
        get => (VirtualDatabase.DataModel.Database)GetValue(VirtualDatabaseProperty);
        set => SetValue(VirtualDatabaseProperty, value);
    }

    /// <summary>
    /// Has no change callback, so assigning new filters alone does not refresh the table; they are
    /// read on the next refresh and on row selection.
    /// </summary>
    public static readonly DependencyProperty FiltrosProperty =
        DependencyProperty.Register("Filtros", typeof(List<Cyreren.Services.Model.Filtro>), typeof(TabelaControl), new FrameworkPropertyMetadata(null, null));

    public List<Cyreren.Services.Model.Filtro> Filtros
    {
        get => (List<Cyreren.Services.Model.Filtro>)GetValue(FiltrosProperty);
        set => SetValue(FiltrosProperty, value);
    }

    public static readonly DependencyProperty TipoSelecaoProperty =
        DependencyProperty.Register("TipoSelecao", typeof(eTipoSelecao?), typeof(TabelaControl), new FrameworkPropertyMetadata(default(eTipoSelecao?), FrameworkPropertyMetadataOptions.None, OnTipoSelecaoChanged));

    public eTipoSelecao? TipoSelecao
    {
        get => (eTipoSelecao?)GetValue(TipoSelecaoProperty);
        set => SetValue(TipoSelecaoProperty, value);
    }

    public static readonly DependencyProperty TipoValorProperty =
        DependencyProperty.Register("TipoValor", typeof(eTipoSelecao?), typeof(TabelaControl), new FrameworkPropertyMetadata(default(eTipoSelecao?), FrameworkPropertyMetadataOptions.None, OnTipoSelecaoChanged));

    public eTipoSelecao? TipoValor
    {
        get => (eTipoSelecao?)GetValue(TipoValorProperty);
        set => SetValue(TipoValorProperty, value);
    }

    /// <summary>
    /// Read only by SalvaPreferencias, where it decides whether this control stores the initial
    /// funnel choice or a follow-up step.
    /// </summary>
    public static readonly DependencyProperty EhPrimeiraColunaProperty =
        DependencyProperty.Register("EhPrimeiraColuna", typeof(bool), typeof(TabelaControl), new FrameworkPropertyMetadata(default(bool)));

    public bool EhPrimeiraColuna
    {
        get => (bool)GetValue(EhPrimeiraColunaProperty);
        set => SetValue(EhPrimeiraColunaProperty, value);
    }

    /// <summary>
    /// Used as the dictionary key when a non-first column saves its choice, mapping the previous
    /// selection type to this one.
    /// </summary>
    public static readonly DependencyProperty TipoSelecaoAnteriorProperty =
        DependencyProperty.Register("TipoSelecaoAnterior", typeof(eTipoSelecao?), typeof(TabelaControl), new FrameworkPropertyMetadata(default(eTipoSelecao?)));

    public eTipoSelecao? TipoSelecaoAnterior
    {
        get => (eTipoSelecao?)GetValue(TipoSelecaoAnteriorProperty);
        set => SetValue(TipoSelecaoAnteriorProperty, value);
    }

    #endregion

    #region Propriedades

    /// <summary>
    /// The returned Task is discarded, but nothing escapes it: SelecaoAlterada catches and logs
    /// every exception from the refresh.
    /// </summary>
    private static void OnTipoSelecaoChanged(DependencyObject dependencyObject, DependencyPropertyChangedEventArgs e)
    {
        (dependencyObject as TabelaControl)?.TipoSelecaoAlterada();
    }

    /// <summary>
    /// Does nothing until all three inputs are set, so bindings that arrive in any order only take
    /// effect once the last one lands.
    /// </summary>
    private async Task TipoSelecaoAlterada()
    {
        if (!TipoSelecao.HasValue || VirtualDatabase == null || !TipoValor.HasValue)
            return;

        ElementoSelecao = ElementoFactory.GetElementoFiltro(TipoSelecao.Value, VirtualDatabase);
        ElementoValor = ElementoFactory.GetElemento(TipoValor.Value, VirtualDatabase);

        await SelecaoAlterada();
    }

    private IElementoFiltro? _elementoSelecao;
    public IElementoFiltro? ElementoSelecao
    {
        get => _elementoSelecao;
        private set
        {
            // Besides ElementoSelecao itself, raises change notices for the two properties derived
            // from it, so bound text and visibility stay in step.
            if (Equals(_elementoSelecao, value)) return;
            _elementoSelecao = value;
            OnPropertyChanged(nameof(TipoSelecaoEhCliente));
            OnPropertyChanged(nameof(NomeModuloCompartilhamento));
            OnPropertyChanged(nameof(ElementoSelecao));
        }
    }

    private IElemento? _elementoValor;
    public IElemento? ElementoValor
    {
        get => _elementoValor;
        private set
        {
            if (Equals(_elementoValor, value)) return;
            _elementoValor = value;
            // NomeModuloCompartilhamento also uses the value element's plural name, so it is
            // notified here too.
            OnPropertyChanged(nameof(NomeModuloCompartilhamento));
            OnPropertyChanged(nameof(ElementoValor));
        }
    }

    /// <summary>
    /// A public entry point that reruns the refresh and preference save with the current elements;
    /// it still waits for _carregado like every other path.
    /// </summary>
    public async void OnTipoValorChanged()
    {
        await SelecaoAlterada();
    }

    #endregion

    #region Observable properties

    private bool _tabelaVisivel = false;

    public bool TabelaVisivel
    {
        get => _tabelaVisivel;
        private set
        {
            if (_tabelaVisivel == value) return;
            _tabelaVisivel = value;
            OnPropertyChanged();
        }
    }

    private ColunaTotal? _entidadeHeader;

    public ColunaTotal? EntidadeHeader
    {
        get => _entidadeHeader;
        private set
        {
            if (Equals(_entidadeHeader, value)) return;
            _entidadeHeader = value;
            OnPropertyChanged();
        }
    }

    private ColunaTotal? _valorHeader;

    public ColunaTotal? ValorHeader
    {
        get => _valorHeader;
        private set
        {
            if (Equals(_valorHeader, value)) return;
            _valorHeader = value;
            OnPropertyChanged();
        }
    }

    private ColunaTotal? _valorPercentualHeader;

    public ColunaTotal? ValorPercentualHeader
    {
        get => _valorPercentualHeader;
        private set
        {
            if (Equals(_valorPercentualHeader, value)) return;
            _valorPercentualHeader = value;
            OnPropertyChanged();
        }
    }

    private List<ItemListaFunil>? _lista;

    public List<ItemListaFunil>? Lista
    {
        get => _lista;
        private set
        {
            if (Equals(_lista, value)) return;
            _lista = value;
            OnPropertyChanged();
        }
    }

    private bool _colunaPercentualVisivel;

    public bool ColunaPercentualVisivel
    {
        get => _colunaPercentualVisivel;
        private set
        {
            if (_colunaPercentualVisivel == value) return;
            _colunaPercentualVisivel = value;
            OnPropertyChanged();
        }
    }

    private Style? _estiloColunaTotal;

    public Style? EstiloColunaTotal
    {
        get => _estiloColunaTotal;
        private set
        {
            if (Equals(_estiloColunaTotal, value)) return;
            _estiloColunaTotal = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// Never assigned in the shown code, so it keeps its initial value of zero.
    /// </summary>
    private float _percentualMaximoRankingTabela = 0;

    /// <summary>
    /// Representa o maior percentual de representatividade na tabela
    /// </summary>
    public float PercentualMaximoRankingTabela
    {
        get => _percentualMaximoRankingTabela;
        private set
        {
            if (_percentualMaximoRankingTabela == value) return;
            _percentualMaximoRankingTabela = value;
            OnPropertyChanged();
        }
    }

    /// <summary>
    /// False while no selection element exists yet; otherwise true only for the customer selection
    /// type.
    /// </summary>
    public bool TipoSelecaoEhCliente => ElementoSelecao != null && ElementoSelecao.TipoElemento == eTipoSelecao.Cliente;

    private bool _permiteCompartilhar;
    public bool PermiteCompartilhar
    {
        get { return _permiteCompartilhar; }
        private set
        {
            if (_permiteCompartilhar == value)
                return;
            _permiteCompartilhar = value;
            OnPropertyChanged();
        }
    }

    
    #endregion

    #region Events

    public event EventHandler<ItemSelecionadoEventArgs>? ItemSelecionado;

    public event PropertyChangedEventHandler? PropertyChanged;

    protected void OnPropertyChanged([CallerMemberName] string? propertyName = null)
    {
        PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
    }

    #endregion

    public event EventHandler<FiltrosSelecionadosRelatorioEventArgs>? FiltrosSelecionadosAlterados;

    public TabelaControl()
    {
        InitializeComponent();
        // Read once at construction from the session user, so a later change of user does not
        // update this control.
        PermiteCompartilhar = SessionSettings.Usuario != null && SessionSettings.Usuario.PermiteExportar;
    }

    private async Task Atualiza()
    {
        // Needs both elements built by TipoSelecaoAlterada, so a Loaded event that fires before
        // the bindings are complete leaves the table hidden.
        if (ElementoValor == null || ElementoSelecao == null || !TipoSelecao.HasValue || !TipoValor.HasValue)
            return;

        // The database is copied to a local so the background lambdas below do not read the
        // dependency property, which must be accessed on the UI thread.
        var virtualDatabase = VirtualDatabase;
        var vendasProdutos = VirtualDatabase.GetVendasProdutoFromFiltros(Filtros).ToList();
        var vendasIDs = vendasProdutos.Select(x => x.VendaID).ToArray();
        // Keeps only the sales with at least one matching product row; Distinct collapses a sale
        // that appears once per matching product into one entry.
        var vendas = await Task.Run(() =>
            virtualDatabase.Vendas
                .Join(
                    vendasProdutos,
                    venda => venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (venda, vendaProduto) => venda
                ).Distinct().ToList()
        );
        // The enum values are copied to locals so that the RankingServices call below, which runs
        // on the thread pool, never reads the dependency properties.
        var tipoSelecao = TipoSelecao.Value;
        var tipoValor = TipoValor.Value;

        var ranking = await Task.Run(() => RankingServices.GetRanking(tipoSelecao, tipoValor, virtualDatabase, vendas, vendasProdutos));
        var valorTotal = ElementoValor.GetTotal(vendas, vendasProdutos);

        var quantidade = ranking.Count;

        var nomePlural = ElementoSelecao.NomePlural;
        // Picks the noun by count: with 1 entity the header reads "1 " plus the lowercased
        // singular name, with 3 it reads "3 " plus the lowercased plural name.
        var textoQuantidade = quantidade == 1 ? ElementoSelecao.NomeSingular : nomePlural;

        EntidadeHeader = new ColunaTotal(ElementoSelecao.NomeSingular,
                                         $"{quantidade.FormatAsNumeric()} {textoQuantidade.ToLower()}");

        var valorHeader = ElementoValor.NomePlural;

        // A zero total is shown as "-" instead of a formatted zero. Any other total is shown
        // with the element's own total format.
        string valorDoTotal = valorTotal != 0 ? ElementoValor.FormatoTotal(valorTotal) : "-";
        // Whether the percentage column shows depends on the pair of selection and value elements,
        // as RankingServices decides.
        ColunaPercentualVisivel = RankingServices.PossuiPercentual(ElementoSelecao, ElementoValor);
        EstiloColunaTotal = ElementoValor.GetEstiloColuna();
        ValorHeader = new ColunaTotal(valorHeader, valorDoTotal, ElementoValor.EstiloTotalColuna, eCorDestaque.Valor);

        string textoPercentual = GetTextoPercentualTotal(ElementoValor);
        // Its total text is "-" or "100%", as chosen by GetTextoPercentualTotal.
        ValorPercentualHeader = new ColunaTotal($"% {valorHeader}", textoPercentual, eEstiloTotalColuna.Percentual, eCorDestaque.Valor);

        // Each ranked pair becomes a row holding the entity, its raw value, the value in the
        // element's total format, and its share of the overall total; for example, 25 against a
        // total of 200 gives 0.125.
        Lista = ranking.Select(item => new ItemListaFunil(item.Item1,
                                                          item.Item2,
                                                          ElementoValor.FormatoTotal((double)item.Item2),
                                                          (float)((float)item.Item2 / valorTotal))).ToList();

        // Set only after every header and the list are assigned, so the table appears with
        // complete data.
        TabelaVisivel = true;
    }

    #region Events

    private void dataGrid_SelectionChanged(Object sender, SelectionChangedEventArgs e)
    {
        if (ElementoSelecao == null || !TipoSelecao.HasValue || !TipoValor.HasValue)
            return;

        // Selection types without a database type produce no filters, so selecting rows then
        // raises nothing.
        var tipoBanco = ElementoSelecao.TipoBanco;
        if (tipoBanco == null)
            return;

        // Each selected row may carry several filter pairs, and each pair becomes its own Filtro
        // of the selection's database type.
        var selecionados = DataGridControl.SelectedItems.Cast<ItemListaFunil>()
                                          .SelectMany(item => item.Entidade.Filtros.Select(cliente => new Cyreren.Services.Model.Filtro(tipoBanco.Value, cliente.Item1, cliente.Item2)))
                                          .ToList();

        // The filters already applied to this column are kept and the rows' filters are added
        // after them, dropping duplicates.
        var selecionado = Filtros.Union(selecionados).Distinct().ToList();

        ItemSelecionado?.Invoke(this, new ItemSelecionadoEventArgs(TipoSelecao.Value, TipoValor.Value, selecionado));
    }

    #endregion

    /// <summary>
    /// Gated on _carregado so property changes made while the control is still setting up do not
    /// start refreshes or save preferences before the Loaded refresh.
    /// </summary>
    private async Task SelecaoAlterada()
    {
        if (!_carregado)
            return;

        try
        {
            await Atualiza();
            // Runs only after a successful refresh; if Atualiza throws, the preferences are left
            // unchanged.
            SalvaPreferencias();
        }
        catch (Exception ex)
        {
            Log.Error(ex, "[Funil]: Erro");

            MessageBox.Show("Houve um erro ao carregar a coluna do funil. Se o problema persistir, recomendamos reinstalar o Cyreren.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
        }
    }

    private void SalvaPreferencias()
    {
        if (!TipoSelecao.HasValue)
            return;

        var preferencias = Preferencias.GetPreferencias();
        // The first column stores the initial selection type, and the value type only when one is
        // set. Every later column stores only the step taken from the previous type.
        if (EhPrimeiraColuna)
        {
            preferencias.Funil_TipoSelecaoInicial = TipoSelecao.Value;

            if (TipoValor.HasValue)
                preferencias.Funil_ValorSelecao = TipoValor.Value;
        }
        else
        {
            if (!TipoSelecaoAnterior.HasValue)
                return;

            var funil = preferencias.Funil_ProximoTipoSelecao;
            // Overwrites an existing mapping for the previous type or adds a new one, so each
            // previous type keeps a single follow-up choice.
            if (funil.ContainsKey(TipoSelecaoAnterior.Value))
            {
                funil[TipoSelecaoAnterior.Value] = TipoSelecao.Value;
            }
            else
            {
                funil.Add(TipoSelecaoAnterior.Value, TipoSelecao.Value);
            }
        }

        preferencias.Salvar();
    }

    private bool _carregado;

    /// <summary>
    /// Runs the first refresh directly, because SelecaoAlterada would skip it while _carregado is
    /// still false.
    /// </summary>
    private async void UserControl_Loaded(object sender, RoutedEventArgs e)
    {
        try
        {
            await Atualiza();
        }
        catch (Exception ex)
        {
            Log.Error(ex, "[Funil]: Erro");

            MessageBox.Show("Houve um erro ao carregar a coluna do funil. Se o problema persistir, recomendamos reinstalar o Cyreren.", "Erro", MessageBoxButton.OK, MessageBoxImage.Error);
        }
        finally
        {
            // Set in finally, so property changes are handled later even when this first load
            // failed.
            _carregado = true;
        }
    }

    internal static string GetTextoPercentualTotal(IElemento elementoValor)
    {
        // Value elements in the percentage and penetration-rate categories show "-" as their
        // percentage total; all others show "100%".
        return elementoValor.CategoriaElemento is eCategoriaElemento.Percentual or eCategoriaElemento.TaxaDePenetracao or eCategoriaElemento.DetalhamentoTaxaDePenetracao
            ? "-"
            : "100%";
    }

    private async Task SaveExcelFile(string caminho)
    {
        ArgumentNullException.ThrowIfNull(DataGridControl);
        // Lista is assumed to be filled by an earlier refresh. The predicate passed to the export
        // skips the column at index 2.
        using var dataTable = DataGridControl.ToDataTable(Lista!);
        await ExcelHelpers.SaveExcelFileAsync(dataTable, caminho, coluna => coluna != 2);
    }

    /// <summary>
    /// Builds a title from the lowercased value plural and selection singular names; notified
    /// whenever either element changes.
    /// </summary>
    public string NomeModuloCompartilhamento => "Relatório de " + ElementoValor.NomePlural.ToLower() + " por " + ElementoSelecao?.NomeSingular.ToLower();

    /// <summary>
    /// Exposes the Excel export as a delegate that takes the destination path.
    /// </summary>
    public Func<string, Task> CreateExcelFile => SaveExcelFile;
}
