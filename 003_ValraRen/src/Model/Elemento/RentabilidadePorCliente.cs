/*
 * Exposes average profitability per customer as a selectable numeric sales KPI, reading from the
 * Database given at construction. Whole-database, date-range and caller-list totals are all
 * delegated to CalculadoraKPI.RentabilidadePorCliente overloads. Per-entity breakdowns take the
 * sale-item query from an IElementoFiltro, join each item to its sale by VendaID, group by the
 * filter's entity and compute the KPI per group. Per-period breakdowns join sales to items
 * directly, bucket rows by the period mapped from each sale's Emissao, and pass the summed item
 * Rentabilidade with the distinct customer count to CalculadoraKPI.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;

namespace ValraRen.Model.Elemento;

public class RentabilidadePorCliente : IElemento, IElementoNumerico
{
    /// <summary>
    /// Source for every overload that takes no explicit lists, and for PossuiAcesso, so the element
    /// reflects whatever state this shared instance holds when queried.
    /// </summary>
    private readonly Database _virtualDatabase;
    public eTipoSelecao TipoElemento => eTipoSelecao.RentabilidadePorCliente;
    public eTipo? TipoBanco => null;
    public string NomeSingular => "Rentabilidade total por cliente";
    public string NomePlural => "Rentabilidade total por cliente";
    /// <summary>
    /// FindResource throws when the key is absent from the application's resources, and the cast
    /// fails if the resource is not of the expected type.
    /// </summary>
    public System.Windows.Media.ImageSource Icone => (System.Windows.Media.ImageSource)System.Windows.Application.Current.FindResource("IconeRentabilidadePorCliente");
    public System.Windows.Media.SolidColorBrush Cor => (System.Windows.Media.SolidColorBrush)System.Windows.Application.Current.FindResource("CorIconeRentabilidadePorCliente");
    public bool PermiteHistorico => false;
    public bool PermiteFiltroDados => false;
    /// <summary>
    /// The "C" format uses the current culture's currency symbol and decimals, so output varies
    /// with the machine's regional settings.
    /// </summary>
    public Func<double, string> FormatoTotal => valor => $"{valor:C}";
    public Func<double, string> FormatoMedia => valor => $"{valor:C}";
    public Type Type => typeof(decimal);
    public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Dinheiro;
    public bool RankingInvertido => false;
    public eCategoriaElemento CategoriaElemento => eCategoriaElemento.KPIVendas;
    /// <summary>
    /// Access is not fixed per element but follows the database's profitability flag at the moment
    /// it is read.
    /// </summary>
    public bool PossuiAcesso => _virtualDatabase.PossuiRentabilidade;
    public string Descricao => "Rentabilidade total gerada por cada cliente, em média";
    public string Sigla => NomePlural;
    
    public RentabilidadePorCliente(Database virtualDatabase)
    {
        _virtualDatabase = virtualDatabase;
    }

    public double GetTotal()
    {
        return (double)CalculadoraKPI.RentabilidadePorCliente(_virtualDatabase);
    }

    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
    {
        // Shorter overloads default todasVendas/todasAsVendas to false, so only the regular sale
        // sets are used unless a caller opts in.
        return GetTotal(dataInicial, dataFinal, false);
    }

    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasVendas)
    {
        return (double)CalculadoraKPI.RentabilidadePorCliente(_virtualDatabase, dataInicial, dataFinal, todasVendas);
    }

    public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        // CalculadoraKPI takes the items first and the sales second here, the reverse of this
        // method's parameters.
        return (double)CalculadoraKPI.RentabilidadePorCliente(vendasProdutos, vendas);
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
    {
        return GetTotalPorEntidade(elemento, false);
    }
    
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
    {
        // The same flag picks both the item query and the sale list, keeping the two sides of the
        // join drawn from the same scope.
        var query = elemento.GetQueryVendasProdutos(todasAsVendas);
        var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

        // The join is inner, so items whose VendaID matches no sale are dropped, and an entity
        // left with no matched items gets no key. Each group carries one sale per item, so a sale
        // with three items appears three times in the sale sequence handed to CalculadoraKPI.
        return query.Join(vendas,
                itemElemento => itemElemento.vendaProduto.VendaID,
                venda => venda.ID,
                (itemElemento, venda) => new { itemElemento, venda })
            .GroupBy(a => a.itemElemento.entidade, a => new { a.venda, a.itemElemento.vendaProduto })
            .Select(g => new
            {
                Entidade = g.Key,
                RentabilidadePorCliente = CalculadoraKPI.RentabilidadePorCliente(g.Select(x => x.vendaProduto), g.Select(x => x.venda)),
            })
            .ToDictionary(x => x.Entidade, x => (object)x.RentabilidadePorCliente);
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        var query = elemento.GetQueryVendasProdutos(dataInicial, dataFinal, todasAsVendas);
        // With a date range and todasAsVendas false, sales come from VendasForaPeriodo rather than
        // Vendas, unlike the overload without dates.
        var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

        return query.Join(vendas,
                itemElemento => itemElemento.vendaProduto.VendaID,
                venda => venda.ID,
                (itemElemento, venda) => new { itemElemento, venda })
            .GroupBy(a => a.itemElemento.entidade, a => new { a.venda, a.itemElemento.vendaProduto })
            .Select(g => new
            {
                Entidade = g.Key,
                RentabilidadePorCliente = CalculadoraKPI.RentabilidadePorCliente(g.Select(x => x.vendaProduto), g.Select(x => x.venda)),
            })
            .ToDictionary(x => x.Entidade, x => (object)x.RentabilidadePorCliente);
    }
    
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        // The caller's vendas feed both the filter's item query and the join, so items must
        // reference sales present in that same sequence to be counted.
        return elemento.GetQueryVendasProdutos(vendas, vendasProdutos).Join(vendas,
                itemElemento => itemElemento.vendaProduto.VendaID,
                venda => venda.ID,
                (itemElemento, venda) => new { itemElemento, venda })
            .GroupBy(a => a.itemElemento.entidade, a => new { a.venda, a.itemElemento.vendaProduto })
            .Select(g => new
            {
                Entidade = g.Key,
                RentabilidadePorCliente = CalculadoraKPI.RentabilidadePorCliente(g.Select(x => x.vendaProduto), g.Select(x => x.venda)),
            })
            .ToDictionary(x => x.Entidade, x => (object)x.RentabilidadePorCliente);
    }
    
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
    {
        // Example: in one period, client 5 has items with Rentabilidade 100 and 50 and client 7
        // has one with 30; the group sums to 180 with 2 distinct ClienteID values, so
        // CalculadoraKPI receives (180, 2). Sales without items produce no joined rows and their
        // customers are not counted.
        return _virtualDatabase.Vendas.Join(_virtualDatabase.VendasProduto,
                venda => venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (venda, vendaProduto) => new { venda, vendaProduto })
            .GroupBy(a => getPeriodo.Invoke(a.venda.Emissao), a => new { a.vendaProduto, a.venda.ClienteID })
            .Select(g => new
            {
                Periodo = g.Key,
                RentabilidadePorCliente = CalculadoraKPI.RentabilidadePorCliente(g.Sum(x => x.vendaProduto.Rentabilidade), g.Select(x => x.ClienteID).Distinct().Count()),
            })
            .ToDictionary(x => x.Periodo, x => (object)x.RentabilidadePorCliente);
    }
    
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
    {
        // Both the sales and items come from the ForaPeriodo sets, and the date filter is applied
        // after the join on each sale's Emissao.
        return _virtualDatabase.VendasForaPeriodo.Join(_virtualDatabase.VendasProdutoForaPeriodo,
                venda => venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (venda, vendaProduto) => new { venda, vendaProduto })
            .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
            .GroupBy(a => getPeriodo.Invoke(a.venda.Emissao), a => new { a.vendaProduto, a.venda.ClienteID })
            .Select(g => new
            {
                Periodo = g.Key,
                RentabilidadePorCliente = CalculadoraKPI.RentabilidadePorCliente(g.Sum(x => x.vendaProduto.Rentabilidade), g.Select(x => x.ClienteID).Distinct().Count()),
            })
            .ToDictionary(x => x.Periodo, x => (object)x.RentabilidadePorCliente);
    }
    
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        // Same grouping as the whole-database overload, but over caller-supplied lists, so the
        // result covers only what the caller passed.
        return vendas.Join(vendasProdutos,
                venda => venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (venda, vendaProduto) => new { venda, vendaProduto })
            .GroupBy(a => getPeriodo.Invoke(a.venda.Emissao), a => new { a.vendaProduto, a.venda.ClienteID })
            .Select(g => new
            {
                Periodo = g.Key,
                RentabilidadePorCliente = CalculadoraKPI.RentabilidadePorCliente(g.Sum(x => x.vendaProduto.Rentabilidade), g.Select(x => x.ClienteID).Distinct().Count()),
            })
            .ToDictionary(x => x.Periodo, x => (object)x.RentabilidadePorCliente);
    }

    public string GetAjudaTotal(double total)
    {
        // Formats through FormatoTotal so the help text shows the same currency rendering as the
        // displayed total.
        return "Cada cliente gerou, em média, " + FormatoTotal(total) + " de rentabilidade no período.";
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
