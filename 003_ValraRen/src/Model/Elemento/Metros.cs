/*
 * Computes the "Metros" numeric element by summing the Metros value of sale items held in a shared
 * Database, giving totals overall, per entity and per period, plus display names, formats and help
 * sentences. Each total reads one of three sources: the database's default collections, its
 * "ForaPeriodo" or "Todas" collections filtered by an inclusive date range on the sale's Emissao,
 * or lists passed in by the caller. Per-entity totals let the given IElementoFiltro do the
 * grouping and only sum each group. Per-period totals join sales to their items on ID and VendaID,
 * then group by the caller's period function.
 */
using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System.Windows.Media;

namespace ValraRen.Model.Elemento;

public class Metros : IElemento, IElementoNumerico
{
    /// <summary>
    /// Source of the names, the access flag and every sale collection. It is set once in the
    /// constructor and read again on each call, so results follow the database's current contents.
    /// </summary>
    private readonly Database _virtualDatabase;

    public eTipoSelecao TipoElemento => eTipoSelecao.Metros;

    public eTipo? TipoBanco => eTipo.Metros;

    /// <summary>
    /// The name comes from the database's description for eTipo.Metros, not from a fixed string.
    /// </summary>
    public string NomeSingular => TipoBanco != null ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : "";

    public string NomePlural => TipoBanco != null ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : "";

    /// <summary>
    /// WPF's FindResource throws if the key is not found, so the application resources must define
    /// both keys before these properties are read.
    /// </summary>
    public ImageSource Icone => (ImageSource)System.Windows.Application.Current.FindResource("IconeMetros");

    public SolidColorBrush Cor => (SolidColorBrush)System.Windows.Application.Current.FindResource("CorIconeMetros");

    public bool PermiteHistorico => true;

    public bool PermiteFiltroDados => false;

    /// <summary>
    /// N0 rounds to a whole number with group separators from the current culture. For example,
    /// 1234.4 shows as "1,234" under en-US, while averages keep two decimals.
    /// </summary>
    public Func<double, string> FormatoTotal => (valor) => string.Format("{0:N0}", valor);

    public Func<double, string> FormatoMedia => (valor) => string.Format("{0:N2}", valor);

    public Type Type => typeof(int);

    public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;

    public bool RankingInvertido => false;

    public bool PossuiAcesso => _virtualDatabase.PossuiMetros;

    public eCategoriaElemento CategoriaElemento => eCategoriaElemento.Quantidade;

    public string Descricao => $"Quantidade total de {NomePlural.ToLower()} vendidos(as). Informação atrelada ao item do pedido";

    public string Sigla => NomePlural;

    public Metros(Database virtualDatabase)
    {
        _virtualDatabase = virtualDatabase;
    }

    public double GetTotal()
    {
        // This sums the database's default item collection as is, with no join to sales and no
        // date filter.
        return Convert.ToDouble(_virtualDatabase.VendasProduto.Sum(x => x.Metros));
    }

    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetTotal(dataInicial, dataFinal, false);
    }

    /// <summary>
    /// The todasAsVendas flag chooses the "Todas" or the "ForaPeriodo" collections for both items
    /// and sales. The inner join drops items whose VendaID has no matching sale. Both bounds are
    /// inclusive, so a sale dated exactly dataFinal is counted.
    /// </summary>
    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        IEnumerable<VendaProduto> vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
        IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

        return vendasProdutos.Join(
            vendas,
            vendaProduto => vendaProduto.VendaID,
            venda => venda.ID,
            (vendaProduto, venda) => new { vendaProduto, venda })
            .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
            .Select(a => a.vendaProduto.Metros)
            .Sum();
    }

    /// <summary>
    /// Sums Metros over every item in vendasProdutos as given, with no date filter.
    /// </summary>
    public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        return vendasProdutos.Sum(x => x.Metros);
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
    {
        return GetTotalPorEntidade(elemento, false);
    }

    /// <summary>
    /// Values are boxed as object to fit the shared dictionary shape, and an empty group sums to 0.
    /// ToDictionary throws if the filter yields the same entity key twice.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
    {
        return elemento
            .GetVendasProdutosPorEntidade(todasAsVendas)
            .Select(x => new
            {
                x.Key,
                Metros = x.Value.Sum(vendaProduto => vendaProduto.Metros)
            })
            .ToDictionary(x => x.Key, x => (object)x.Metros);
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        return elemento
            .GetVendasProdutosPorEntidade(dataInicial, dataFinal, todasAsVendas)
            .Select(x => new
            {
                x.Key,
                Metros = x.Value.Sum(vendaProduto => vendaProduto.Metros)
            })
            .ToDictionary(x => x.Key, x => (object)x.Metros);
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        return elemento
            .GetVendasProdutosPorEntidade(vendas, vendasProdutos)
            .Select(x => new
            {
                x.Key,
                Metros = x.Value.Sum(vendaProduto => vendaProduto.Metros)
            })
            .ToDictionary(x => x.Key, x => (object)x.Metros);
    }

    /// <summary>
    /// Grouping relies on Periodo equality, so dates that map to equal Periodo values share one
    /// entry. For example, if getPeriodo maps a date to its month, items of 2.5 and 1.5 from sales
    /// in that month give a single entry of 4. Keys from GroupBy are distinct, so ToDictionary
    /// cannot meet a duplicate key.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
    {
        return _virtualDatabase.Vendas
           .Join(
               _virtualDatabase.VendasProduto,
               venda => venda.ID,
               vendaProduto => vendaProduto.VendaID,
               (venda, vendaProduto) => new { venda, vendaProduto })
           .GroupBy(
               a => getPeriodo(a.venda.Emissao),
               a => a.vendaProduto)
           .Select(g => new
           {
               Periodo = g.Key,
               Metros = g.Sum(x => x.Metros)
           })
           .ToDictionary(x => x.Periodo, x => (object)x.Metros);
    }

    /// <summary>
    /// Same grouping, but over the "ForaPeriodo" collections, keeping only sales whose Emissao
    /// falls within the inclusive range before grouping.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
    {
        return _virtualDatabase.VendasForaPeriodo
           .Join(
               _virtualDatabase.VendasProdutoForaPeriodo,
               venda => venda.ID,
               vendaProduto => vendaProduto.VendaID,
               (venda, vendaProduto) => new { venda, vendaProduto })
           .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
           .GroupBy(
               a => getPeriodo(a.venda.Emissao),
               a => a.vendaProduto)
           .Select(g => new
           {
               Periodo = g.Key,
               Metros = g.Sum(x => x.Metros)
           })
           .ToDictionary(x => x.Periodo, x => (object)x.Metros);
    }

    /// <summary>
    /// Same grouping over the caller's lists. Items without a matching sale in vendas are left out
    /// by the join.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        return vendas
           .Join(
               vendasProdutos,
               venda => venda.ID,
               vendaProduto => vendaProduto.VendaID,
               (venda, vendaProduto) => new { venda, vendaProduto })
           .GroupBy(
               a => getPeriodo(a.venda.Emissao),
               a => a.vendaProduto)
           .Select(g => new
           {
               Periodo = g.Key,
               Metros = g.Sum(x => x.Metros)
           })
           .ToDictionary(x => x.Periodo, x => (object)x.Metros);
    }

    /// <summary>
    /// The singular name is used only when total is exactly 1. A total of 0 or 2 takes the plural.
    /// </summary>
    public string GetAjudaTotal(double total) => $"Foram vendidos {FormatoTotal(total)} {(total == 1 ? NomeSingular : NomePlural).ToLower()} no período.";

    public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo) => $"São vendidos, em média, {FormatoMedia(total)} {(total == 1 ? NomeSingular : NomePlural).ToLower()} por {nomePeriodo}.";

    /// <summary>
    /// Same singular or plural rule as the other help texts, with the value shown to two decimals.
    /// </summary>
    public string GetAjudaMediaPorCliente(double total)
    {
        var nomeMetros = total == 1 ? NomeSingular : NomePlural;

        return $"Cada cliente compra, em média, {FormatoMedia(total)} {nomeMetros.ToLower()}.";
    }
}
