/*
 * Exposes the average-orders-per-month KPI as a selectable numeric element, together with its
 * display metadata: names, icon, colour, number format and help text. Every figure comes from
 * CalculadoraKPI.PedidosPorMes. That method receives either the database, with an optional date
 * range, or a set of sales taken from the database, from a caller's list, or from the per-entity
 * groups of an IElementoFiltro. Per-entity and per-period results are dictionaries of boxed
 * doubles, so consumers must unbox them as the type reported by Type.
 */
using System.Windows;
using System.Windows.Media;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Model.Elemento;
using ValraRen.Services;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;

namespace ValraRen.Model.Elemento;

public class PedidosPorMes(Database virtualDatabase) : IElemento, IElementoNumerico
{
    /// <summary>
    /// The shared in-memory database that every overload without an explicit sales list reads from.
    /// </summary>
    private readonly Database _virtualDatabase = virtualDatabase;

    public eTipoSelecao TipoElemento => eTipoSelecao.PedidosPorMes;
    public eTipo? TipoBanco => null;
    public string NomeSingular => "Pedidos por mês";
    public string NomePlural => "Pedidos por mês";
    /// <summary>
    /// This is resolved from the application resources on every read. FindResource throws if the
    /// key is missing, so the resource dictionary must be loaded before this property is accessed.
    /// </summary>
    public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconePedidosPorMes");
    public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconePedidosPorMes");
    public bool PermiteHistorico => true;
    public bool PermiteFiltroDados => false;
    /// <summary>
    /// Values are shown with one decimal place in the current culture, so 3.456 becomes "3.5".
    /// </summary>
    public Func<double, string> FormatoTotal => (valor) => valor.ToString("N1");
    public Func<double, string> FormatoMedia => (valor) => valor.ToString("N1");
    /// <summary>
    /// Declares the runtime type behind the object values in the per-entity and per-period
    /// dictionaries, which hold boxed doubles.
    /// </summary>
    public Type Type => typeof(double);
    public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;
    public bool RankingInvertido => false;
    public eCategoriaElemento CategoriaElemento => eCategoriaElemento.KPIPeriodo;
    public bool PossuiAcesso => true;
    public string Descricao => "Quantidade média de pedidos realizado por mês";
    public string Sigla => NomePlural;

    public double GetTotal() => CalculadoraKPI.PedidosPorMes(_virtualDatabase);

    /// <summary>
    /// Defaults todasAsVendas to false, and the other overloads that omit that flag follow the same
    /// pattern.
    /// </summary>
    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal) => GetTotal(dataInicial, dataFinal, false);

    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => CalculadoraKPI.PedidosPorMes(_virtualDatabase, dataInicial, dataFinal, todasAsVendas);

    public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos) => CalculadoraKPI.PedidosPorMes(vendas);

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento) => GetTotalPorEntidade(elemento, false);

    /// <summary>
    /// The filter element splits the sales by entity, and each entity's sales are reduced to one
    /// average, so the result has one entry per group returned.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
    {
        return elemento.GetVendasPorEntidade(todasAsVendas)
                .Select(x => new
                {
                    Elemento = x.Key,
                    PedidosPorMes = CalculadoraKPI.PedidosPorMes(x.Value)
                })
                .ToDictionary(x => x.Elemento, x => (object)x.PedidosPorMes);
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal) => GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        return elemento.GetVendasPorEntidade(dataInicial, dataFinal, todasAsVendas)
                .Select(x => new
                {
                    Elemento = x.Key,
                    PedidosPorMes = CalculadoraKPI.PedidosPorMes(x.Value)
                })
                .ToDictionary(x => x.Elemento, x => (object)x.PedidosPorMes);
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        return elemento.GetVendasPorEntidade(vendas, vendasProdutos)
                .Select(x => new
                {
                    Elemento = x.Key,
                    PedidosPorMes = CalculadoraKPI.PedidosPorMes(x.Value)
                })
                .ToDictionary(x => x.Elemento, x => (object)x.PedidosPorMes);
    }

    /// <summary>
    /// Groups every sale in the database by the period its emission date maps to. A period with no
    /// sales gets no entry rather than a zero.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
    {
        return _virtualDatabase.Vendas
                .GroupBy(venda => getPeriodo(venda.Emissao))
                .Select(g => new
                {
                    Periodo = g.Key,
                    PedidosPorDia = CalculadoraKPI.PedidosPorMes(g)
                })
                .ToDictionary(x => x.Periodo, x => (object)x.PedidosPorDia);
    }

    /// <summary>
    /// Reads VendasForaPeriodo instead of Vendas and applies the range itself. Both ends are
    /// inclusive, so sales dated exactly on dataInicial or dataFinal are counted.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
    {
        return _virtualDatabase.VendasForaPeriodo
                .Where(venda => venda.Emissao >= dataInicial && venda.Emissao <= dataFinal)
                .GroupBy(venda => getPeriodo(venda.Emissao))
                .Select(g => new
                {
                    Periodo = g.Key,
                    PedidosPorDia = CalculadoraKPI.PedidosPorMes(g)
                })
                .ToDictionary(x => x.Periodo, x => (object)x.PedidosPorDia);
    }

    /// <summary>
    /// Uses the same grouping as the database overloads but over the caller's list, so an already
    /// filtered set can be broken down by period.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        return vendas
                .GroupBy(venda => getPeriodo(venda.Emissao))
                .Select(g => new
                {
                    Periodo = g.Key,
                    PedidosPorDia = CalculadoraKPI.PedidosPorMes(g)
                })
                .ToDictionary(x => x.Periodo, x => (object)x.PedidosPorDia);
    }

    /// <summary>
    /// The plural is chosen on the raw value: 1 gives "pedido", while 2.5 gives "2.5 pedidos", with
    /// the decimal separator taken from the culture.
    /// </summary>
    public string GetAjudaTotal(double total) => $"São feitos, em média, {FormatoTotal(total)} pedido{(total != 1 ? "s" : "")} por mês.";

    /// <summary>
    /// Returns an empty string, so no help text is offered for the per-period average.
    /// </summary>
    public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo) => "";

    public string GetAjudaMediaPorCliente(double total) => $"Cada cliente compra realiza, em média, {FormatoTotal(total)} pedido{(total != 1 ? "s" : "")} por mês.";
}
