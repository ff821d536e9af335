/*
 * Implements a numeric KPI element for the average number of orders per weekday, handing every
 * calculation to CalculadoraKPI. Totals come from the virtual database, from a date range on it,
 * or from lists of sales passed in. Per-entity totals take each entity's sales from the filter
 * element, and per-period totals group sales by the period that getPeriodo assigns to each
 * emission date. Every result is returned as a boxed double so callers can treat all element types
 * alike.
 */
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System.Windows;
using System.Windows.Media;

namespace ValraRen.Model.Elemento;

public class PedidosPorDiaDaSemana : IElemento, IElementoNumerico
{
    /// <summary>
    /// Source of sales for the overloads that take no explicit list.
    /// </summary>
    private readonly Database _virtualDatabase;

    public PedidosPorDiaDaSemana(Database virtualDatabase)
    {
        _virtualDatabase = virtualDatabase;
    }

    public eTipoSelecao TipoElemento => eTipoSelecao.PedidosPorDiaDaSemana;
    public eTipo? TipoBanco => null;


    public string NomeSingular => "Pedidos por dia de semana";
    public string NomePlural => "Pedidos por dia de semana";
    /// <summary>
    /// Looked up again on every read, so Application.Current must exist, and FindResource throws if
    /// the key is missing from the application resources.
    /// </summary>
    public ImageSource? Icone => (ImageSource)Application.Current.FindResource("IconePedidosPorDia");
    public SolidColorBrush? Cor => (SolidColorBrush)Application.Current.FindResource("CorIconePedidosPorDia");

    public bool PermiteHistorico => true;
    public bool PermiteFiltroDados => false;

    /// <summary>
    /// Both formats show one decimal place with the current culture's separators, so 3.25 is shown
    /// as 3.3 or 3,3.
    /// </summary>
    public Func<double, string> FormatoTotal => static valor => valor.ToString("N1");
    public Func<double, string> FormatoMedia => static valor => valor.ToString("N1");

    public Type Type => typeof(double);
    public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;
    public bool RankingInvertido => false;

    public eCategoriaElemento CategoriaElemento => eCategoriaElemento.KPIPeriodo;
    public bool PossuiAcesso => true;

    public string? Descricao => $"Quantidade média de pedidos realizado por dia";
    /// <summary>
    /// The abbreviation is the full plural name.
    /// </summary>
    public string? Sigla => NomePlural;

    public double GetTotal()
    {
        return CalculadoraKPI.PedidosPorDiaDaSemana(_virtualDatabase);
    }
    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
    {
        // Defaults todasAsVendas to false, as the other two-argument overloads do.
        return GetTotal(dataInicial, dataFinal, false);
    }
    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        return CalculadoraKPI.PedidosPorDiaDaSemana(_virtualDatabase, dataInicial, dataFinal, todasAsVendas);
    }
    public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        return CalculadoraKPI.PedidosPorDiaDaSemana(vendas);
    }
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
    {
        return GetTotalPorEntidade(elemento, false);
    }
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
    {
        // Each entity's sales go through the same calculator overload used for lists of sales,
        // giving one average per entity.
        return elemento.GetVendasPorEntidade(todasAsVendas)
                       .Select(static x => (x.Key, PedidosPorDiaDaSemana: CalculadoraKPI.PedidosPorDiaDaSemana(x.Value)))
                       .ToDictionary(static x => x.Key, static x => (object)x.PedidosPorDiaDaSemana);
    }
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
    }
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        return elemento.GetVendasPorEntidade(dataInicial, dataFinal, todasAsVendas)
                       .Select(static x => (x.Key, PedidosPorDiaDaSemana: CalculadoraKPI.PedidosPorDiaDaSemana(x.Value)))
                       .ToDictionary(static x => x.Key, static x => (object)x.PedidosPorDiaDaSemana);
    }
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        return elemento.GetVendasPorEntidade(vendas, vendasProdutos)
                       .Select(static x => (x.Key, PedidosPorDiaDaSemana: CalculadoraKPI.PedidosPorDiaDaSemana(x.Value)))
                       .ToDictionary(static x => x.Key, static x => (object)x.PedidosPorDiaDaSemana);
    }
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
    {
        // Groups all sales in Vendas by the period of their emission date, so only periods that
        // have at least one sale appear as keys.
        return _virtualDatabase.Vendas
                                  .GroupBy(venda => getPeriodo(venda.Emissao))
                                  .Select(static g => (Periodo: g.Key, PedidosPorDia: CalculadoraKPI.PedidosPorDiaDaSemana(g)))
                                  .ToDictionary(static x => x.Periodo, static x => (object)x.PedidosPorDia);
    }
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
    {
        // Unlike the unfiltered overload, this reads VendasForaPeriodo and keeps sales whose
        // emission date lies within the range, with both ends included.
        return _virtualDatabase.VendasForaPeriodo
                                  .Where(venda => venda.Emissao >= dataInicial && venda.Emissao <= dataFinal)
                                  .GroupBy(venda => getPeriodo(venda.Emissao))
                                  .Select(static g => (Periodo: g.Key, PedidosPorDia: CalculadoraKPI.PedidosPorDiaDaSemana(g)))
                                  .ToDictionary(static x => x.Periodo, static x => (object)x.PedidosPorDia);
    }
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        // Uses only the passed sales, grouped by the period of their emission date.
        return vendas.GroupBy(venda => getPeriodo(venda.Emissao))
                     .Select(static g => (Periodo: g.Key, PedidosPorDia: CalculadoraKPI.PedidosPorDiaDaSemana(g)))
                     .ToDictionary(static x => x.Periodo, static x => (object)x.PedidosPorDia);
    }
    /// <summary>
    /// The plural test uses the unrounded value: 1.0 gives "pedido", while 2.5 gives "pedidos".
    /// </summary>
    public string GetAjudaTotal(double total) => $"São feitos, em média, {FormatoTotal(total)} pedido{(total != 1 ? "s" : "")} por dia da semana.";

    public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
    {
        return "";
    }
    public string GetAjudaMediaPorCliente(double total)
    {
        // The figure is formatted with FormatoTotal, so a total of 0.75 appears as 0.8 or 0,8
        // depending on culture.
        return $"Cada cliente compra realiza, em média, {FormatoTotal(total)} pedido(s) por dia (exceto finais de semana).";
    }
}
