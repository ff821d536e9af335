/*
 * Reports the kilos of sold items as a numeric element. Totals, per-entity sums and per-period
 * sums are computed with LINQ, either over the sale and sale-item collections held by the injected
 * Database or over lists the caller passes in. Date-ranged queries join each item to its sale by
 * VendaID and keep the pairs whose sale Emissao falls inside the inclusive range. Display and help
 * texts combine the database's singular and plural type descriptions with two-decimal formatting.
 */
using System.Windows;
using System.Windows.Media;
using ValraRen.Helpers;
using ValraRen.VirtualDatabase;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;

namespace ValraRen.Model.Elemento;

public class Quilos(Database virtualDatabase) : IElemento, IElementoNumerico
{
    /// <summary>
    /// Only source of data for totals and names; every call reads from it again, so nothing here is
    /// cached.
    /// </summary>
    private readonly Database _virtualDatabase = virtualDatabase;

    public eTipoSelecao TipoElemento => eTipoSelecao.Quilos;

    public eTipo? TipoBanco => eTipo.Quilos;

    /// <summary>
    /// TipoBanco is fixed and never null, so the empty-string branch is not reached in this class.
    /// </summary>
    public string NomeSingular => TipoBanco is null ? "" : _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value);

    public string NomePlural => TipoBanco is null ? "" : _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value);

    /// <summary>
    /// Resolved from application resources on each access; FindResource throws if the key is not
    /// defined.
    /// </summary>
    public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeQuilos");

    public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeQuilos");

    public bool PermiteHistorico => true;

    public bool PermiteFiltroDados => false;

    /// <summary>
    /// N2 gives two decimals with group separators in the current culture, e.g. 1234.5 becomes
    /// "1,234.50" under en-US.
    /// </summary>
    public Func<double, string> FormatoTotal => valor => string.Format("{0:N2}", valor);

    public Func<double, string> FormatoMedia => valor => string.Format("{0:N2}", valor);

    public Type Type => typeof(int);

    public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;

    public bool RankingInvertido => false;

    public eCategoriaElemento CategoriaElemento => eCategoriaElemento.Quantidade;

    public bool PossuiAcesso => _virtualDatabase.PossuiQuilos;

    public string Descricao => "Quantidade total de " + NomePlural.ToLower() + " vendidos(as). Informação atrelada ao item do pedido";

    public string Sigla => NomePlural;

    /// <summary>
    /// Sums Quilos over every item in VendasProduto with no date filter.
    /// </summary>
    public double GetTotal() => Convert.ToDouble(_virtualDatabase.VendasProduto.Sum(x => x.Quilos));

    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal) => GetTotal(dataInicial, dataFinal, false);

    /// <summary>
    /// With todasVendas the full TodasVendas pair is used, otherwise the ForaPeriodo pair. Both
    /// bounds are inclusive, so for 1 Mar to 31 Mar an item of a sale emitted on 31 Mar counts. An
    /// item whose VendaID matches no sale is dropped by the inner join.
    /// </summary>
    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasVendas)
    {
        var vendasProdutos = todasVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
        var vendas = todasVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

        return vendasProdutos.Join(vendas, vendaProduto => vendaProduto.VendaID, venda => venda.ID, (vendaProduto, venda) => new { vendaProduto, venda }).Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal).Select(a => a.vendaProduto.Quilos).Sum();
    }

    /// <summary>
    /// Sums the given items directly.
    /// </summary>
    public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos) => vendasProdutos.Sum(x => x.Quilos);

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento) => GetTotalPorEntidade(elemento, false);

    /// <summary>
    /// Grouping by entity is delegated to the filter element; each group's items are summed and
    /// boxed to fit the object-valued dictionary. ToDictionary throws if two groups share a key.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas) => elemento.GetVendasProdutosPorEntidade(todasAsVendas).Select(x => new { x.Key, Quilos = x.Value.Sum(vendaProduto => vendaProduto.Quilos) }).ToDictionary(x => x.Key, x => (object)x.Quilos);

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal) => GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
    
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => elemento.GetVendasProdutosPorEntidade(dataInicial, dataFinal, todasAsVendas).Select(x => new { x.Key, Quilos = x.Value.Sum(vendaProduto => vendaProduto.Quilos) }).ToDictionary(x => x.Key, x => (object)x.Quilos);

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => elemento.GetVendasProdutosPorEntidade(vendas, vendasProdutos).Select(x => new { x.Key, Quilos = x.Value.Sum(vendaProduto => vendaProduto.Quilos) }).ToDictionary(x => x.Key, x => (object)x.Quilos);

    /// <summary>
    /// Each joined item is keyed by the Periodo that getPeriodo returns for its sale date. For
    /// example, a monthly mapper sends items from sales on 3 May and 20 May to the same key.
    /// Periods without sales get no entry.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo) => _virtualDatabase.Vendas.Join(_virtualDatabase.VendasProduto, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto }).GroupBy(a => getPeriodo.Invoke(a.venda.Emissao), a => a.vendaProduto).Select(g => new { Periodo = g.Key, Quilos = g.Sum(x => x.Quilos) }).ToDictionary(x => x.Periodo, x => (object)x.Quilos);

    /// <summary>
    /// Same grouping over the ForaPeriodo collections, first filtered to the inclusive date range.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal) => _virtualDatabase.VendasForaPeriodo.Join(_virtualDatabase.VendasProdutoForaPeriodo, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto }).Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal).GroupBy(a => getPeriodo.Invoke(a.venda.Emissao), a => a.vendaProduto).Select(g => new { Periodo = g.Key, Quilos = g.Sum(x => x.Quilos) }).ToDictionary(x => x.Periodo, x => (object)x.Quilos);

    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos) => vendas.Join(vendasProdutos, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto }).GroupBy(a => getPeriodo.Invoke(a.venda.Emissao), a => a.vendaProduto).Select(g => new { Periodo = g.Key, Quilos = g.Sum(x => x.Quilos) }).ToDictionary(x => x.Periodo, x => (object)x.Quilos);

    /// <summary>
    /// The singular name is used only when total is exactly 1, so 1.0 reads singular while 0.5 and
    /// 0 read plural.
    /// </summary>
    public string GetAjudaTotal(double total) => $"Foram vendidos {FormatoTotal(total)} {(total == 1 ? NomeSingular : NomePlural).ToLower()} no período.";

    public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo) => $"São vendidos, em média, {FormatoMedia(total)} {(total == 1 ? NomeSingular : NomePlural).ToLower()} por {nomePeriodo}.";

    public string GetAjudaMediaPorCliente(double total) => $"Cada cliente compra, em média, {FormatoMedia(total)} {(total == 1 ? NomeSingular : NomePlural).ToLower()}.";
}
