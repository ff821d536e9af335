/*
 * Reports the average sales value per weekday as a numeric element, with display metadata and
 * several ways to compute it. Each calculation collects sales and their product lines, from the
 * virtual database or from lists the caller passes in, and hands them to
 * CalculadoraKPI.ValorMedioPorDiaDaSemana. The per-entity and per-period methods pair each product
 * line with its sale by VendaID, group the pairs, and compute the KPI once per group. The
 * date-range overloads read the wider ForaPeriodo collections and filter by Emissao themselves.
 */
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System.Windows;
using System.Windows.Media;
using ValraRen.Services;

namespace ValraRen.Model.Elemento;
public class ValorMedioDiaSemana : IElemento, IElementoNumerico
{
    public eTipoSelecao TipoElemento => eTipoSelecao.ValorMedioDiaSemana;
    public eTipo? TipoBanco => null;
    public string NomeSingular => "Valor médio por dia de semana";
    public string NomePlural => "Valor médio por dia de semana";
    /// <summary>
    /// FindResource throws if the key is missing from the application resources, and the lookup and
    /// cast run again on every access.
    /// </summary>
    public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeValorMedioDiaSemana")!;
    public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeValorMedioDiaSemana")!;
    public bool PermiteHistorico => true;
    public bool PermiteFiltroDados => false;
    /// <summary>
    /// The "C" format uses the current culture's currency symbol and decimals.
    /// </summary>
    public Func<double, string> FormatoTotal => (valor) => valor.ToString("C");
    public Func<double, string> FormatoMedia => (valor) => valor.ToString("C");
    /// <summary>
    /// The calculator returns decimal, but every GetTotal overload casts the result to double for
    /// the interface.
    /// </summary>
    public Type Type => typeof(decimal);
    public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Dinheiro;
    public bool RankingInvertido => false;
    public eCategoriaElemento CategoriaElemento => eCategoriaElemento.KPIPeriodo;
    /// <summary>
    /// Access to this element follows the database's PossuiValor flag.
    /// </summary>
    public bool PossuiAcesso => _virtualDatabase.PossuiValor;
    public string Descricao => "Valor total em vendas por dia de semana, em média";
    public string Sigla => "Valor por dia";

    private readonly Database _virtualDatabase;
    public ValorMedioDiaSemana(Database virtualDatabase)
    {
        _virtualDatabase = virtualDatabase;
    }

    #region Métodos
    public double GetTotal()
    {
        return (double)CalculadoraKPI.ValorMedioPorDiaDaSemana(_virtualDatabase);
    }

    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
    {
        // Defaults to the normal sales set and leaves out TodasVendas.
        return GetTotal(dataInicial, dataFinal, false);
    }

    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasVendas)
    {
        // The range total is taken from the Valor element and passed to the calculator with the
        // dates, instead of the rows. Casting it to decimal throws OverflowException if the double
        // is NaN, infinite or out of decimal range.
        double moeda = new Valor(_virtualDatabase).GetTotal(dataInicial, dataFinal, todasVendas);
        return (double)CalculadoraKPI.ValorMedioPorDiaDaSemana(dataInicial, dataFinal, (decimal)moeda);
    }

    public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        return (double) CalculadoraKPI.ValorMedioPorDiaDaSemana(vendasProdutos, vendas);
    }
    #endregion

    #region Métodos por entidade
    // Dictionary<Entidade(8), Total>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
    {
        // Same as the overload below with todasAsVendas false, so the join runs against Vendas.
        return GetTotalPorEntidade(elemento, false);
    }

    // Dictionary<Entidade(8), Total>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
    {
        var query = elemento.GetQueryVendasProdutos(todasAsVendas);
        // The sales collection must match the one the filter query was built from, or product
        // lines without a matching sale are dropped by the inner join.
        IEnumerable<Venda> vendas = !todasAsVendas? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas;

        return query.Join(
            vendas, q => q.vendaProduto.VendaID, venda => venda.ID, (q, venda) => new {query = q, venda}) // Join agora sim!
            .GroupBy(a => a.query.entidade, a => new {a.query.vendaProduto, a.venda}) // Agrupar por entidade
            .Select(g => new
                { Elemento = g.Key, ValorMedioDiaSemana = CalculadoraKPI.ValorMedioPorDiaDaSemana(g.Select(x => x.vendaProduto), g.Select(x => x.venda).Distinct()) })
            .ToDictionary(x => x.Elemento, object (x) => x.ValorMedioDiaSemana);
    }

    // Dictionary<Entidade(Param 2), Total>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
    }

    // Dictionary<Entidade(Param 2), Total>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        var query = elemento.GetQueryVendasProdutos(dataInicial, dataFinal, todasAsVendas);
        // VendasForaPeriodo is read here rather than Vendas, and the Where below keeps only the
        // requested range.
        IEnumerable<Venda> vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;

        return query.Join(
                vendas, q => q.vendaProduto.VendaID, venda => venda.ID, (q, venda) => new {query = q, venda}) // Join agora sim!
            .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
            .GroupBy(a => a.query.entidade, a => new {a.query.vendaProduto, a.venda}) // Agrupar por entidade
            .Select(g => new
                { Elemento = g.Key, ValorMedioDiaSemana = CalculadoraKPI.ValorMedioPorDiaDaSemana(g.Select(x => x.vendaProduto), g.Select(x => x.venda).Distinct()) })
            .ToDictionary(x => x.Elemento, object (x) => x.ValorMedioDiaSemana);
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas,
        IEnumerable<VendaProduto> vendasProdutos)
    {
        // Obtém o Produto, que vai repetir nas vendas, para poder fazer o Join com a venda depois
        var parcialQuery = elemento.GetQueryVendasProdutos(vendas, vendasProdutos);

        // Faz o Join com as vendas e as agrupa pelo tipo do elemento
        // Obtém o valor do elemento (operação numérica) e retorna, já jogando em um
        // Dictionary (que é a interface do método)
        return parcialQuery
            .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (query, venda) => new {query, venda})
            .GroupBy(j => j.query.entidade, j => new {j.query.vendaProduto, j.venda})
            .Select(g => new
                { Elemento = g.Key, ValorMedioDiaSemana = CalculadoraKPI.ValorMedioPorDiaDaSemana(g.Select(x => x.vendaProduto), g.Select(x => x.venda).Distinct()) })
            .ToDictionary(x => x.Elemento, object (x) => x.ValorMedioDiaSemana);
    }
    #endregion

    #region Métodos por período
    // Dictionary<Período, Total>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
    {
        // An inner join, so sales without product lines contribute nothing.
        return _virtualDatabase.Vendas.Join(_virtualDatabase.VendasProduto, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new {venda, vendaProduto}) // Join agora sim!
            .GroupBy(a => getPeriodo(a.venda.Emissao), a => new {a.vendaProduto, a.venda}) // Agrupar por período
            .Select(g => new
                { Periodo = g.Key, ValorMedio = CalculadoraKPI.ValorMedioPorDiaDaSemana(g.Select(x => x.vendaProduto), g.Select(x => x.venda).Distinct()) })
            .ToDictionary(x => x.Periodo, object(x) => x.ValorMedio);
    }

    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
    {
        // The ForaPeriodo collections are used so the inclusive Emissao filter below can select
        // any range, not only the loaded period.
        return _virtualDatabase.VendasForaPeriodo.Join(_virtualDatabase.VendasProdutoForaPeriodo, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new {venda, vendaProduto}) // Join agora sim!
            .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
            .GroupBy(a => getPeriodo(a.venda.Emissao), a => new {a.vendaProduto, a.venda}) // Agrupar por período
            .Select(g => new
                { Periodo = g.Key, ValorMedio = CalculadoraKPI.ValorMedioPorDiaDaSemana(g.Select(x => x.vendaProduto), g.Select(x => x.venda).Distinct()) })
            .ToDictionary(x => x.Periodo, object(x) => x.ValorMedio);
    }

    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        // Works only on the given lists, with the same grouping as the database-backed overloads.
        return vendas.Join(vendasProdutos, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new {venda, vendaProduto}) // Join agora sim!
            .GroupBy(a => getPeriodo(a.venda.Emissao), a => new {a.vendaProduto, a.venda}) // Agrupar por período
            .Select(g => new
                { Periodo = g.Key, ValorMedio = CalculadoraKPI.ValorMedioPorDiaDaSemana(g.Select(x => x.vendaProduto), g.Select(x => x.venda).Distinct()) })
            .ToDictionary(x => x.Periodo, object(x) => x.ValorMedio);
    }

    #endregion

    #region Ajudas
    public string GetAjudaTotal(double total)
    {
        // The help text is built with FormatoTotal, so the amount shows in the current currency
        // format.
        return "Há um total de " + FormatoTotal(total) + " em vendas por dia (exceto finais de semana).";
    }

    public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
    {
        // Returns an empty string for any total and period name.
        return "";
    }

    public string GetAjudaMediaPorCliente(double total)
    {
        // Reuses the total format to present the value as an average per customer per day.
        return "Cada cliente compra, em média, " + FormatoTotal(total) + " por dia (exceto finais de semana).";
    }
    #endregion
}
