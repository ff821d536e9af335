/*
 * Works out the sales margin KPI from the shared sales database by summing item sale values and
 * profitability and passing both sums to CalculadoraKPI.Margem. It does this for the whole
 * database, for a date range, for caller-supplied lists, and grouped by entity or by period. The
 * per-entity and per-period dictionaries box each margin as object so callers can treat them like
 * other elements' results. The element is available only when the database has both sale values
 * and profitability.
 */
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Model.Elemento;

public class Margem : IElemento, IElementoNumerico
{
    /// <summary>
    /// Shared sales database that every overload without explicit lists reads from; it must be set
    /// in the constructor before any total is requested.
    /// </summary>
    private readonly Database _virtualDatabase;

    public eTipoSelecao TipoElemento => eTipoSelecao.Margem;

    public eTipo? TipoBanco => null;

    public string NomeSingular => "Margem";

    public string NomePlural => "Margem";

    public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeMargem");

    public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeMargem");

    public bool PermiteHistorico => true;

    public bool PermiteFiltroDados => false;

    /// <summary>
    /// P2 multiplies by 100 and shows two decimals, so 0.1234 renders as 12.34%, with spacing and
    /// separator set by the current culture.
    /// </summary>
    public Func<double, string> FormatoTotal => valor => $"{valor:P2}";

    public Func<double, string> FormatoMedia => valor => $"{valor:P2}";

    public Type Type => typeof(float);

    public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Percentual;

    public bool RankingInvertido => false;

    public eCategoriaElemento CategoriaElemento => eCategoriaElemento.KPIVendas;

    public bool PossuiAcesso
    {
        get
        {
            // Both flags are required because the margin needs value and profitability together;
            // if either is missing, the element has no access.
            return _virtualDatabase.PossuiValor && _virtualDatabase.PossuiRentabilidade;
        }
    }

    public string Descricao
    {
        get
        {
            return "Percentual da rentabilidade dentro do valor vendido";
        }
    }

    /// <summary>
    /// Reuses NomePlural, so the acronym is also "Margem".
    /// </summary>
    public string Sigla => NomePlural;

    public Margem(Database virtualDatabase)
    {
        _virtualDatabase = virtualDatabase;
    }

    public double GetTotal()
    {
        return CalculadoraKPI.Margem(_virtualDatabase);
    }

    /// <summary>
    /// Defaults todasAsVendas to false, the same default used by the other short overloads.
    /// </summary>
    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetTotal(dataInicial, dataFinal, false);
    }

    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        return CalculadoraKPI.Margem(_virtualDatabase, dataInicial, dataFinal, todasAsVendas);
    }

    /// <summary>
    /// Sums are taken over all items before one margin is computed, so larger sales weigh more:
    /// items (Valor 100, Rentabilidade 20) and (300, 30) send 400 and 50 to Margem, not two
    /// separate ratios.
    /// </summary>
    public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        var valor = vendasProdutos.Sum(x => x.Valor);
        var rentabilidade = vendasProdutos.Sum(x => x.Rentabilidade);
        return CalculadoraKPI.Margem(valor, rentabilidade);
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
    {
        return GetTotalPorEntidade(elemento, false);
    }

    /// <summary>
    /// Each entity's item list is summed on its own and turned into one margin, so every entity
    /// returned by GetVendasProdutosPorEntidade gets exactly one entry.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
    {
        return elemento.GetVendasProdutosPorEntidade(todasAsVendas)
            .Select(x =>
            {
                var valor = x.Value.Sum(vendaProduto => vendaProduto.Valor);
                var rentabilidade = x.Value.Sum(vendaProduto => vendaProduto.Rentabilidade);
                return new { Elemento = x.Key, Margem = CalculadoraKPI.Margem(valor, rentabilidade) };
            })
            .ToDictionary(x => x.Elemento, x => (object)x.Margem);
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
    }

    /// <summary>
    /// The date range and todasAsVendas flag go straight to the filter element, which selects the
    /// items; the margin maths is the same as the overload without dates.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        return elemento.GetVendasProdutosPorEntidade(dataInicial, dataFinal, todasAsVendas)
            .Select(x =>
            {
                var valor = x.Value.Sum(vendaProduto => vendaProduto.Valor);
                var rentabilidade = x.Value.Sum(vendaProduto => vendaProduto.Rentabilidade);
                return new { Elemento = x.Key, Margem = CalculadoraKPI.Margem(valor, rentabilidade) };
            })
            .ToDictionary(x => x.Elemento, x => (object)x.Margem);
    }

    /// <summary>
    /// Uses the caller's sales and items instead of the database, letting the filter group an
    /// already-selected subset.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        return elemento.GetVendasProdutosPorEntidade(vendas, vendasProdutos)
            .Select(x =>
            {
                var valor = x.Value.Sum(vendaProduto => vendaProduto.Valor);
                var rentabilidade = x.Value.Sum(vendaProduto => vendaProduto.Rentabilidade);
                return new { Elemento = x.Key, Margem = CalculadoraKPI.Margem(valor, rentabilidade) };
            })
            .ToDictionary(x => x.Elemento, x => (object)x.Margem);
    }

    /// <summary>
    /// The join on VendaID links each item to its sale so it can be grouped by the sale's Emissao
    /// date; items without a matching sale are dropped. Periods with no joined items do not appear
    /// in the result.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
    {
        return (from venda in _virtualDatabase.Vendas
                join vendaProduto in _virtualDatabase.VendasProduto on venda.ID equals vendaProduto.VendaID
                select new
                {
                    venda,
                    vendaProduto
                } into a
                group a.vendaProduto by getPeriodo(a.venda.Emissao) into g
                select new
                {
                    Periodo = g.Key,
                    Margem = CalculadoraKPI.Margem(g.Sum(x => x.Valor), g.Sum(x => x.Rentabilidade))
                }).ToDictionary(x => x.Periodo, x => (object)x.Margem);
    }

    /// <summary>
    /// Reads the VendasForaPeriodo collections instead of Vendas and keeps sales dated from
    /// dataInicial through dataFinal, with both ends inclusive.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
    {
        return (from venda in _virtualDatabase.VendasForaPeriodo
                join vendaProduto in _virtualDatabase.VendasProdutoForaPeriodo on venda.ID equals vendaProduto.VendaID
                select new
                {
                    venda,
                    vendaProduto
                } into a
                where a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal
                group a.vendaProduto by getPeriodo(a.venda.Emissao) into g
                select new
                {
                    Periodo = g.Key,
                    Margem = CalculadoraKPI.Margem(g.Sum(x => x.Valor), g.Sum(x => x.Rentabilidade))
                }).ToDictionary(x => x.Periodo, x => (object)x.Margem);
    }

    /// <summary>
    /// Same join and grouping as the whole-database overload, but over the supplied lists.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        return (from venda in vendas
                join vendaProduto in vendasProdutos on venda.ID equals vendaProduto.VendaID
                select new
                {
                    venda,
                    vendaProduto
                } into a
                group a.vendaProduto by getPeriodo(a.venda.Emissao) into g
                select new
                {
                    Periodo = g.Key,
                    Margem = CalculadoraKPI.Margem(g.Sum(x => x.Valor), g.Sum(x => x.Rentabilidade))
                }).ToDictionary(x => x.Periodo, x => (object)x.Margem);
    }

    public string GetAjudaTotal(double total)
    {
        // Puts the total in the sentence through FormatoTotal, so the help text matches the P2
        // display.
        return $"A margem no período foi de {FormatoTotal(total)}.";
    }

    public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
    {
        return "";
    }

    public string GetAjudaMediaPorCliente(double total)
    {
        return "";
    }
}
