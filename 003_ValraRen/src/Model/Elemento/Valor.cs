/*
 * Supplies the sales-value metric. It sums the Valor of sale-item records and formats the result
 * as currency. Totals come in three shapes: a single number, a dictionary per entity built from
 * item groups that the filter element supplies, and a dictionary per period built by joining sales
 * to their items and grouping on the sale's Emissao date. Date-range overloads without a flag pass
 * false, which selects the ForaPeriodo collections. Every query reads the one database given to
 * the constructor, so results reflect whatever its collections hold at call time.
 */
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Model.Elemento;

public class Valor
    : IElemento,
    IElementoNumerico
{
    /// <summary>
    /// Assigned only in the constructor; every total and the access check read from it.
    /// </summary>
    readonly ValraRen.VirtualDatabase.DataModel.Database _virtualDatabase;

    public Views.Controls.PopupSelecao.eTipoSelecao TipoElemento => Views.Controls.PopupSelecao.eTipoSelecao.Valor;
    public eTipo? TipoBanco => null;
    public string NomeSingular => "Valor";
    public string NomePlural => "Valor";
    public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeValor");
    public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeValor");
    public bool PermiteHistorico => true;
    public bool PermiteFiltroDados => false;
    /// <summary>
    /// The "C" format uses the current culture's currency, so 1234.5 becomes "$1,234.50" under
    /// en-US.
    /// </summary>
    public Func<double, string> FormatoTotal => (valor) => String.Format("{0:C}", valor);
    public Func<double, string> FormatoMedia => (valor) => String.Format("{0:C}", valor);

    public Type Type => typeof(decimal);

    public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Dinheiro;

    public bool RankingInvertido => false;

    public eCategoriaElemento CategoriaElemento => eCategoriaElemento.Valor;

    /// <summary>
    /// Access is not decided here; it mirrors the database's own flag on each read.
    /// </summary>
    public bool PossuiAcesso => _virtualDatabase.PossuiValor;

    public string Descricao => "Valor total em vendas";

    /// <summary>
    /// Returns the plural name, so the abbreviation is the full word "Valor".
    /// </summary>
    public string Sigla => NomePlural;

    public Valor(ValraRen.VirtualDatabase.DataModel.Database virtualDatabase)
    {
        _virtualDatabase = virtualDatabase;
    }

    /// <summary>
    /// Sums every item in VendasProduto with no date filter; an empty collection gives 0.
    /// </summary>
    public double GetTotal()
        => (double)_virtualDatabase.VendasProduto.Sum(x => x.Valor);

    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
        => GetTotal(dataInicial, dataFinal, false);

    /// <summary>
    /// Items are joined to their sale by VendaID so each value can be tested against the sale's
    /// Emissao. An item with no matching sale is dropped by the inner join. Both bounds are
    /// inclusive, so equal start and end dates keep that one day. The flag switches both sources
    /// together, to the Todas collections or to the ForaPeriodo ones.
    /// </summary>
    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        => (double)(todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo)
        .Join(todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo,
            vendaProduto => vendaProduto.VendaID,
            venda => venda.ID,
            (vendaProduto, venda) => new { vendaProduto, venda }
        )
        .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
        .Select(a => a.vendaProduto.Valor)
        .Sum();

    /// <summary>
    /// The result comes only from the given item list; no dates are checked here.
    /// </summary>
    public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
        => (double)vendasProdutos.Sum(x => x.Valor);

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        => GetTotalPorEntidade(elemento, false);

    /// <summary>
    /// Each entity's item group is summed on its own. The dictionary value is the raw Sum result
    /// boxed as object, not converted to double.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        => elemento.GetVendasProdutosPorEntidade(todasAsVendas)
        .Select(x => new
        {
            x.Key,
            ValorTotal = x.Value.Sum(vendaProduto => vendaProduto.Valor)
        })
        .ToDictionary(x => x.Key, x => (object)x.ValorTotal);

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        => GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);

    /// <summary>
    /// Date filtering is delegated to the filter element; this method only sums each group it
    /// returns.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        => elemento.GetVendasProdutosPorEntidade(dataInicial, dataFinal, todasAsVendas)
        .Select(x => new
        {
            x.Key,
            ValorTotal = x.Value.Sum(vendaProduto => vendaProduto.Valor)
        })
        .ToDictionary(x => x.Key, x => (object)x.ValorTotal);

    /// <summary>
    /// The caller's lists replace the database collections as the source the filter element groups.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        => elemento.GetVendasProdutosPorEntidade(vendas, vendasProdutos)
        .Select(x => new
        {
            x.Key,
            ValorTotal = x.Value.Sum(vendaProduto => vendaProduto.Valor)
        })
        .ToDictionary(x => x.Key, x => (object)x.ValorTotal);

    /// <summary>
    /// getPeriodo maps each sale date to a Periodo, and grouping merges all dates that map to equal
    /// keys. For example, with a monthly mapping, sales on the 3rd and the 20th add into one entry.
    /// Periods with no sales get no key at all.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
        => _virtualDatabase.Vendas.Join(_virtualDatabase.VendasProduto,
            venda => venda.ID,
            vendaProduto => vendaProduto.VendaID,
            (venda, vendaProduto) => new { venda, vendaProduto }
        )
        .GroupBy(
            a => getPeriodo(a.venda.Emissao),
            a => a.vendaProduto,
            (periodo, g) => new { Periodo = periodo, Valor = g.Sum(x => x.Valor) }
        )
        .ToDictionary(x => x.Periodo, x => (object)x.Valor);

    /// <summary>
    /// Same grouping over the ForaPeriodo collections, kept to the inclusive date range before
    /// grouping.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
        => _virtualDatabase.VendasForaPeriodo.Join(_virtualDatabase.VendasProdutoForaPeriodo,
            venda => venda.ID,
            vendaProduto => vendaProduto.VendaID,
            (venda, vendaProduto) => new { venda, vendaProduto }
        )
        .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
        .GroupBy(
            a => getPeriodo(a.venda.Emissao),
            a => a.vendaProduto,
            (periodo, g) => new { Periodo = periodo, Valor = g.Sum(x => x.Valor) }
        )
        .ToDictionary(x => x.Periodo, x => (object)x.Valor);

    /// <summary>
    /// Uses the caller's lists instead, with no date filter.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
        => vendas.Join(vendasProdutos,
            venda => venda.ID,
            vendaProduto => vendaProduto.VendaID,
            (venda, vendaProduto) => new { venda, vendaProduto }
        )
        .GroupBy(
            a => getPeriodo(a.venda.Emissao),
            a => a.vendaProduto,
            (periodo, g) => new { Periodo = periodo, Valor = g.Sum(x => x.Valor) }
        )
        .ToDictionary(x => x.Periodo, x => (object)x.Valor);

    /// <summary>
    /// Uses FormatoTotal, so the amount appears in the culture's currency format.
    /// </summary>
    public string GetAjudaTotal(double total)
        => $"Houve {FormatoTotal(total)} em vendas no período.";

    public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
        => $"Há um total de {FormatoMedia(total)} em vendas por {nomePeriodo}, em média.";

    /// <summary>
    /// Lowercases the plural name, so the sentence reads "em valor".
    /// </summary>
    public string GetAjudaMediaPorCliente(double total)
        => $"Há um total de {FormatoMedia(total)} em {NomePlural.ToLower()} por cliente, em média.";
}
