/*
 * Provides a sales KPI, the average number of distinct products per order, for code that works
 * through IElemento and IElementoNumerico. Every figure comes from
 * Services.CalculadoraKPI.SKUsPorPedido, fed either from the injected Database, from lists the
 * caller passes in, or from per-entity groups of sale lines that the filter element supplies.
 * Period breakdowns join sales to their lines on ID and VendaID, then group the lines by the
 * period that getPeriodo assigns to each sale's emission date. Display members read their icon and
 * colour from the running WPF application's resources.
 */
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Model.Elemento;

public class SKUsPorPedido(Database virtualDatabase) : IElemento, IElementoNumerico
{
    #region Model

    /// <summary>
    /// Source for the parameterless total and for the period breakdowns that take no explicit
    /// lists.
    /// </summary>
    private readonly Database _virtualDatabase = virtualDatabase;

    #endregion

    #region Public Properties

    public eTipoSelecao TipoElemento => eTipoSelecao.SKUsPorPedido;

    public eTipo? TipoBanco => null;

    public string NomeSingular => "SKUs por pedido";

    public string NomePlural => "SKUs por pedido";

    /// <summary>
    /// FindResource throws if the key is not among the application's resources, and
    /// Application.Current must exist. Every read of this property or of Cor does a fresh lookup.
    /// </summary>
    public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeSKUsPorPedido");

    public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeSKUsPorPedido");

    public bool PermiteHistorico => true;

    public bool PermiteFiltroDados => false;

    /// <summary>
    /// N2 gives two decimals with the current culture's separators, so 2.5 becomes "2.50".
    /// </summary>
    public System.Func<double, string>? FormatoTotal => valor => $"{valor:N2}";

    public System.Func<double, string>? FormatoMedia => valor => $"{valor:N2}";

    public System.Type Type => typeof(double);

    public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;

    public bool RankingInvertido => false;

    public bool PossuiAcesso => true;

    public string Descricao => "Quantidade média de diferentes produtos por pedido";

    public eCategoriaElemento CategoriaElemento => eCategoriaElemento.KPIVendas;

    public string Sigla => NomePlural;

    #endregion

    #region Public Methods

    public double GetTotal()
    {
        return Services.CalculadoraKPI.SKUsPorPedido(_virtualDatabase);
    }

    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetTotal(dataInicial, dataFinal, false);
    }

    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasVendas)
    {
        return Services.CalculadoraKPI.SKUsPorPedido(_virtualDatabase, dataInicial, dataFinal);
    }

    public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        return Services.CalculadoraKPI.SKUsPorPedido(vendasProdutos);
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
    {
        return GetTotalPorEntidade(elemento, false);
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
    {
        // Each entity's group of sale lines is reduced to one KPI value. The value is boxed to
        // object to match the interface's dictionary type. ToDictionary throws if two groups share
        // the same Entidade.
        return elemento.GetVendasProdutosPorEntidade(todasAsVendas)
            .Select(x => new
            {
                Entidade = x.Key,
                QuantidadeMediaPedido = Services.CalculadoraKPI.SKUsPorPedido(x.Value)
            })
            .ToDictionary(x => x.Entidade, object (x) => x.QuantidadeMediaPedido);
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
    {
        // The named argument sends the call to the four-parameter overload below with
        // todasAsVendas set to false.
        return GetTotalPorEntidade(elemento, dataInicial, dataFinal, todasAsVendas: false);
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        return elemento.GetVendasProdutosPorEntidade(dataInicial, dataFinal, todasAsVendas)
            .Select(x => new
            {
                Entidade = x.Key,
                QuantidadeMediaPedido = Services.CalculadoraKPI.SKUsPorPedido(x.Value)
            })
            .ToDictionary(x => x.Entidade, object (x) => x.QuantidadeMediaPedido);
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        return elemento.GetVendasProdutosPorEntidade(vendas, vendasProdutos)
            .Select(x => new
            {
                Entidade = x.Key,
                QuantidadeMediaPedido = Services.CalculadoraKPI.SKUsPorPedido(x.Value)
            })
            .ToDictionary(x => x.Entidade, object (x) => x.QuantidadeMediaPedido);
    }

    public Dictionary<Periodo, object> GetTotalPorPeriodo(System.Func<DateOnly, Periodo> getPeriodo)
    {
        // Because the join is inner, sales with no product lines never reach a group. Each group
        // holds only the sale lines, keyed by the period of their sale. For example, with a
        // monthly getPeriodo, lines from sales emitted on the 3rd and the 20th of the same month
        // fall into one group. Periods with no sales get no entry, and Periodo needs value
        // equality for GroupBy to merge keys.
        return _virtualDatabase.Vendas.Join(_virtualDatabase.VendasProduto,
            venda => venda.ID,
            vendaProduto => vendaProduto.VendaID,
            (venda, vendaProduto) => new { venda, vendaProduto })
        .GroupBy(a => getPeriodo(a.venda.Emissao),
            a => a.vendaProduto)
        .Select(g => new
            {
                Periodo = g.Key,
                SKUPorPedido = Services.CalculadoraKPI.SKUsPorPedido(g)
            })
        .ToDictionary(x=> x.Periodo, object (x) => x.SKUPorPedido);
    }

    public Dictionary<Periodo, object> GetTotalPorPeriodo(System.Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
    {
        // Reads the VendasForaPeriodo collections rather than Vendas, then keeps only sales whose
        // emission date lies within the range. Both ends of the range are inclusive, so a sale
        // emitted exactly on dataFinal is counted.
        return _virtualDatabase.VendasForaPeriodo.Join(_virtualDatabase.VendasProdutoForaPeriodo,
            venda => venda.ID,
            vendaProduto => vendaProduto.VendaID,
            (venda, vendaProduto) => new { venda, vendaProduto })
        .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
        .GroupBy(a => getPeriodo(a.venda.Emissao),
                a => a.vendaProduto)
            .Select(g => new
            {
                Periodo = g.Key,
                SKUPorPedido = Services.CalculadoraKPI.SKUsPorPedido(g)
            })
            .ToDictionary(x=> x.Periodo, object (x) => x.SKUPorPedido);
    }

    public Dictionary<Periodo, object> GetTotalPorPeriodo(System.Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        // Same join, grouping and reduction as the database versions, but applied to the caller's
        // lists, with no date filter.
        return vendas.Join(
            vendasProdutos,
            venda => venda.ID,
            vendaProduto => vendaProduto.VendaID,
            (venda, vendaProduto) => new { venda, vendaProduto })
        .GroupBy(a => getPeriodo(a.venda.Emissao),
                a => a.vendaProduto
        )
            .Select(g => new
            {
                Periodo = g.Key,
                SKUPorPedido = Services.CalculadoraKPI.SKUsPorPedido(g)
            })
            .ToDictionary(x=> x.Periodo, object (x) => x.SKUPorPedido);
    }

    /// <summary>
    /// Chooses the plural by exact comparison with 1. A total of 1 reads "1.00 SKU." and a total of
    /// 2.5 reads "2.50 SKUs.".
    /// </summary>
    public string GetAjudaTotal(double total) => $"Cada pedido tem, em média, {FormatoTotal(total)} SKU{(total != 1 ? "s" : "")}.";

    public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
    {
        return "";
    }

    public string GetAjudaMediaPorCliente(double total)
    {
        return "";
    }

    #endregion
}
