/*
 * Describes managers as one analysable element of sales data. It answers counts, groupings and
 * lookups over the in-memory sales database passed to the constructor. Most queries start from a
 * manager collection, inner-join sales on the manager ID, and may also join sale items or clients.
 * They can then filter by an inclusive issue-date range and group by manager into dictionaries
 * keyed by Entidade. A todasAsVendas flag switches each query from the restricted collections to
 * the full ones, while the count methods reduce sales to distinct manager IDs overall, per period
 * or per entity of another element.
 */
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using static ValraRen.Helpers.VirtualDatabaseExtensions;
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Model.Elemento;

/// <summary>
/// Implements both element interfaces. Every answer is computed from _virtualDatabase on each call
/// with nothing cached, so results reflect the collections as they are at that moment.
/// </summary>
public class Gerente : IElemento, IElementoFiltro
{
    /// <summary>
    /// Set once by the constructor and used by every query, name and access check. A null database
    /// only fails when a member first reads it.
    /// </summary>
    private readonly Database _virtualDatabase;

    /// <summary>
    /// TipoBanco is always eTipo.Gerente in this class, so the empty-string branch is never taken
    /// and both names come from the database's type descriptions.
    /// </summary>
    public string NomeSingular => TipoBanco is not null ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : "";
    public string NomePlural => TipoBanco is not null ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : "";
    /// <summary>
    /// Both resources are looked up through the running WPF application on every access. A missing
    /// key makes FindResource throw, and a resource of another type makes the cast throw.
    /// </summary>
    public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeGerentes");
    public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeGerentes");
    public bool PermiteHistorico => true;
    public bool PermiteFiltroDados => true;
    public eTipo? TipoBanco => eTipo.Gerente;
    public eTipoSelecao TipoElemento => eTipoSelecao.Gerente;
    /// <summary>
    /// Totals are shown with no decimals and averages with two, in the current culture; under
    /// en-US, 1234.6 becomes 1,235 and 2.5 becomes 2.50.
    /// </summary>
    public Func<double, string> FormatoTotal => valor => $"{valor:N0}";
    public Func<double, string> FormatoMedia => valor => $"{valor:N2}";
    public Type Type => typeof(int);
    public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;
    public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDePedido;
    /// <summary>
    /// First throws InvalidOperationException when no type entry has TipoColuna Gerente. Otherwise
    /// the Ativo flag of the first matching entry decides access.
    /// </summary>
    public bool PossuiAcesso => _virtualDatabase.Tipos.First(x => x.TipoColuna == eTipo.Gerente).Ativo;
    public bool RankingInvertido => false;
    public string Descricao => "Informação atrelada ao pedido";
    public string Sigla => NomePlural;

    public Gerente(Database virtualDatabase) => _virtualDatabase = virtualDatabase;

    /// <summary>
    /// Returns the restricted manager collection by default and the full one when todasAsVendas is
    /// true, without consulting sales at all.
    /// </summary>
    public IEnumerable<Entidade> GetEntidades(bool todasAsVendas) => !todasAsVendas ? _virtualDatabase.Gerentes : _virtualDatabase.TodosGerentes;

    /// <summary>
    /// Counts every entry in the restricted manager collection, whether or not it has sales. The
    /// dated overloads differ: they count only managers that appear on sales.
    /// </summary>
    public double GetTotal() => _virtualDatabase.Gerentes.Count();

    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal) => GetTotal(dataInicial, dataFinal, false);

    /// <summary>
    /// Counts distinct GerenteID values among sales issued within the inclusive range. For example,
    /// sales on the two boundary days by managers 3, 3 and 8 give 2, and managers with no sale in
    /// range are not counted.
    /// </summary>
    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        var vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;
        var gerentes = vendas.Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal).Select(x => x.GerenteID).Distinct();
        return gerentes.Count();
    }

    /// <summary>
    /// Counts distinct GerenteID values in the given sales list, so an empty list gives 0.
    /// </summary>
    public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        var gerentes = vendas.Select(x => x.GerenteID).Distinct();
        return gerentes.Count();
    }

    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade() => GetVendasProdutosPorEntidade(false);
    /// <summary>
    /// Inner-joins manager to sale on ID, then sale to sale item on the sale ID, and groups the
    /// items by manager object. Managers without sales, or whose sales have no items, are absent
    /// from the dictionary. GroupBy and ToDictionary use the same default key equality, so no
    /// duplicate key can arise, and each value is a projection over an already built group.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas) =>
        (!todasAsVendas ? _virtualDatabase.Gerentes : _virtualDatabase.TodosGerentes)
        .Join(!todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas, gerente => gerente.ID, venda => venda.GerenteID, (gerente, venda) => new { gerente, venda })
        .Join(!todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => new { a, vendaProduto })
        .GroupBy(a => a.a.gerente, a => a.vendaProduto)
        .Select(g => new { Gerente = g.Key, VendasProdutos = g.Select(x => x) })
        .ToDictionary(x => (Entidade)x.Gerente, x => x.VendasProdutos);

    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal) => GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);

    /// <summary>
    /// Uses the same join chain as the undated overload, but defaults to the ForaPeriodo manager,
    /// sale and item collections. The issue-date filter keeps both endpoints, so a range from the
    /// 1st to the 31st includes sales issued on both days. Filtering happens after both joins, so a
    /// manager whose sales all fall outside the range is absent.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) =>
        (!todasAsVendas ? _virtualDatabase.GerentesForaPeriodo : _virtualDatabase.TodosGerentes)
        .Join(!todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas, gerente => gerente.ID, venda => venda.GerenteID, (gerente, venda) => new { gerente, venda })
        .Join(!todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => new { a, vendaProduto })
        .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
        .GroupBy(a => a.a.gerente, a => a.vendaProduto)
        .Select(g => new { Gerente = g.Key, VendasProdutos = g.Select(x => x) })
        .ToDictionary(x => (Entidade)x.Gerente, x => x.VendasProdutos);

    /// <summary>
    /// Joins the full manager collection against sales and items supplied by the caller, so the
    /// caller decides which sales count and any filtering must already be applied to those
    /// sequences.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) =>
        _virtualDatabase.TodosGerentes
        .Join(vendas, gerente => gerente.ID, venda => venda.GerenteID, (gerente, venda) => new { gerente, venda })
        .Join(vendasProdutos, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => new { a, vendaProduto })
        .GroupBy(a => a.a.gerente, a => a.vendaProduto)
        .Select(g => new { Gerente = g.Key, VendasProdutos = g.Select(x => x) })
        .ToDictionary(x => (Entidade)x.Gerente, x => x.VendasProdutos);

    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade() => GetVendasPorEntidade(false);
    /// <summary>
    /// Groups sales by manager through an inner join on GerenteID. A sale whose GerenteID matches
    /// no manager in the chosen collection is dropped, and so is a manager without sales.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas) =>
        (!todasAsVendas ? _virtualDatabase.Gerentes : _virtualDatabase.TodosGerentes)
        .Join(!todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas, gerente => gerente.ID, venda => venda.GerenteID, (gerente, venda) => new { gerente, venda })
        .GroupBy(a => a.gerente, a => a.venda)
        .Select(g => new { Gerente = g.Key, Vendas = g.Select(x => x) })
        .ToDictionary(x => (Entidade)x.Gerente, x => x.Vendas);

    /// <summary>
    /// The options object picks both the sales table and the manager table, so this overload
    /// follows whatever restriction those options carry instead of a todasAsVendas flag.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
    {
        var vendas = options.GetTabelaVendas(_virtualDatabase);
        return options.GetTabela<ValraRen.VirtualDatabase.DataModel.Gerente>(_virtualDatabase)
            .Join(vendas, gerente => gerente.ID, venda => venda.GerenteID, (gerente, venda) => new { gerente, venda })
            .GroupBy(a => a.gerente, a => a.venda)
            .Select(g => new { Gerente = g.Key, Vendas = g.Select(x => x) })
            .ToDictionary(x => (Entidade)x.Gerente, x => x.Vendas);
    }

    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal) => GetVendasPorEntidade(dataInicial, dataFinal, false);

    /// <summary>
    /// Date-filtered form of the grouping above. The inclusive range test runs on each joined pair
    /// before grouping, over the ForaPeriodo collections unless todasAsVendas is true.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) =>
        (!todasAsVendas ? _virtualDatabase.GerentesForaPeriodo : _virtualDatabase.TodosGerentes)
        .Join(!todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas, gerente => gerente.ID, venda => venda.GerenteID, (gerente, venda) => new { gerente, venda })
        .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
        .GroupBy(a => a.gerente, a => a.venda)
        .Select(g => new { Gerente = g.Key, Vendas = g.Select(x => x) })
        .ToDictionary(x => (Entidade)x.Gerente, x => x.Vendas);

    /// <summary>
    /// Groups the supplied sales by manager, drawing managers from the full collection so any
    /// manager on those sales can be matched.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) =>
        _virtualDatabase.TodosGerentes
        .Join(vendas, gerente => gerente.ID, venda => venda.GerenteID, (gerente, venda) => new { gerente, venda })
        .GroupBy(a => a.gerente, a => a.venda)
        .Select(g => new { Gerente = g.Key, Vendas = g.Select(x => x) })
        .ToDictionary(x => (Entidade)x.Gerente, x => x.Vendas);

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade() => GetClientesPorEntidade(false);
    /// <summary>
    /// Joins manager to sale and sale to client, then groups clients by manager. A client appears
    /// once per sale, so a client with three sales under one manager shows up three times in that
    /// manager's sequence.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas) =>
        (!todasAsVendas ? _virtualDatabase.Gerentes : _virtualDatabase.TodosGerentes)
        .Join(!todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas, gerente => gerente.ID, venda => venda.GerenteID, (gerente, venda) => new { gerente, venda })
        .Join(!todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
        .GroupBy(a => a.a.gerente, a => a.cliente)
        .Select(g => new { Gerente = g.Key, Clientes = g.Select(x => x) })
        .ToDictionary(x => (Entidade)x.Gerente, x => x.Clientes);

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal) => GetClientesPorEntidade(dataInicial, dataFinal, false);
    /// <summary>
    /// Dated form of the client grouping, with inclusive range filtering after both joins. It uses
    /// the ForaPeriodo manager, sale and client collections unless todasAsVendas is true.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) =>
        (!todasAsVendas ? _virtualDatabase.GerentesForaPeriodo : _virtualDatabase.TodosGerentes)
        .Join(!todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas, gerente => gerente.ID, venda => venda.GerenteID, (gerente, venda) => new { gerente, venda })
        .Join(!todasAsVendas ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
        .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
        .GroupBy(a => a.a.gerente, a => a.cliente)
        .Select(g => new { Gerente = g.Key, Clientes = g.Select(x => x) })
        .ToDictionary(x => (Entidade)x.Gerente, x => x.Clientes);

    /// <summary>
    /// Matches the supplied sales against the ForaPeriodo manager and client collections. A sale
    /// whose manager or client is not in those collections contributes nothing.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) =>
     _virtualDatabase.GerentesForaPeriodo
        .Join(vendas, gerente => gerente.ID, venda => venda.GerenteID, (gerente, venda) => new { gerente, venda })
        .Join(_virtualDatabase.ClientesForaPeriodo, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
        .GroupBy(a => a.a.gerente, a => a.cliente)
        .Select(g => new { Gerente = g.Key, Clientes = g.Select(x => x) })
        .ToDictionary(x => (Entidade)x.Gerente, x => x.Clientes);

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento) => GetTotalPorEntidade(elemento, false);
    /// <summary>
    /// Asks the other element to group sales by its own entities, then counts distinct GerenteID
    /// values in each group. For example, a client whose sales were handled by managers 2, 2 and 5
    /// maps to 2. Counts are boxed because the signature returns object values.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas) =>
        elemento.GetVendasPorEntidade(todasAsVendas)
        .Select(x => new { x.Key, Gerentes = x.Value.Select(venda => venda.GerenteID).Distinct().Count() })
        .ToDictionary(x => x.Key, x => (object)x.Gerentes);

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal) => GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
    /// <summary>
    /// Same count, but the other element's grouping is limited to the inclusive date range, and
    /// todasAsVendas is passed through to it.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) =>
        elemento.GetVendasPorEntidade(dataInicial, dataFinal, todasAsVendas)
        .Select(x => new { x.Key, Gerentes = x.Value.Select(venda => venda.GerenteID).Distinct().Count() })
        .ToDictionary(x => x.Key, x => (object)x.Gerentes);

    /// <summary>
    /// Same count over the caller-supplied sales and items, which the other element groups by its
    /// own entities.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) =>
        elemento.GetVendasPorEntidade(vendas, vendasProdutos)
        .Select(x => new { x.Key, Gerentes = x.Value.Select(venda => venda.GerenteID).Distinct().Count() })
        .ToDictionary(x => x.Key, x => (object)x.Gerentes);

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos() => GetQueryVendasProdutos(false);
    /// <summary>
    /// Returns a deferred sequence with one manager and sale item pair per item. It is re-evaluated
    /// against the current collections each time it is enumerated.
    /// </summary>
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas) =>
        (!todasAsVendas ? _virtualDatabase.Gerentes : _virtualDatabase.TodosGerentes)
        .Join(!todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas, gerente => gerente.ID, venda => venda.GerenteID, (gerente, venda) => new { gerente, venda })
        .Join(!todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => (entidade: (Entidade)a.gerente, vendaProduto));

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal) => GetQueryVendasProdutos(dataInicial, dataFinal, false);
    /// <summary>
    /// Deferred pairs of manager and sale item for sales issued within the inclusive range, over
    /// the ForaPeriodo collections unless todasAsVendas is true.
    /// </summary>
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) =>
        (!todasAsVendas ? _virtualDatabase.GerentesForaPeriodo : _virtualDatabase.TodosGerentes)
        .Join(!todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas, gerente => gerente.ID, venda => venda.GerenteID, (gerente, venda) => new { gerente, venda })
        .Join(!todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => new { a, vendaProduto })
        .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
        .Select(a => (entidade: (Entidade)a.a.gerente, a.vendaProduto));

    /// <summary>
    /// Pairs each supplied sale item with the manager of its sale, taking managers from the
    /// ForaPeriodo collection.
    /// </summary>
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) =>
        _virtualDatabase.GerentesForaPeriodo
        .Join(vendas, gerente => gerente.ID, venda => venda.GerenteID, (gerente, venda) => new { gerente, venda })
        .Join(vendasProdutos, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => (entidade: (Entidade)a.gerente, vendaProduto));

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes() => GetQueryClientes(false);
    /// <summary>
    /// Grouping on an anonymous key of manager and client collapses repeated sales, so each pair is
    /// yielded once. Anonymous types compare by their members, which use the entities' own
    /// equality.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas) =>
     (!todasAsVendas ? _virtualDatabase.Gerentes : _virtualDatabase.TodosGerentes)
        .Join(!todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas, gerente => gerente.ID, venda => venda.GerenteID, (gerente, venda) => new { gerente, venda })
        .Join(!todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
        .GroupBy(a => new { a.a.gerente, a.cliente }, a => a.a.venda)
        .Select(g => (entidade: (Entidade)g.Key.gerente, g.Key.cliente));

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal) => GetQueryClientes(dataInicial, dataFinal, false);
    /// <summary>
    /// No grouping is applied here, so a pair is yielded once for every sale in range; a client
    /// with two sales under the same manager in the range appears twice.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) =>
        (!todasAsVendas ? _virtualDatabase.GerentesForaPeriodo : _virtualDatabase.TodosGerentes)
        .Join(!todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas, gerente => gerente.ID, venda => venda.GerenteID, (gerente, venda) => new { gerente, venda })
        .Join(!todasAsVendas ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
        .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
        .Select(a => (entidade: (Entidade)a.a.gerente, a.cliente));

    /// <summary>
    /// Yields one manager and client pair per supplied sale, matching managers and clients from the
    /// ForaPeriodo collections.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) =>
     _virtualDatabase.GerentesForaPeriodo
        .Join(vendas, gerente => gerente.ID, venda => venda.GerenteID, (gerente, venda) => new { gerente, venda })
        .Join(_virtualDatabase.ClientesForaPeriodo, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => (entidade: (Entidade)a.gerente, cliente));

    /// <summary>
    /// Maps each sale's issue date to a period with getPeriodo and counts distinct managers per
    /// period. For example, three sales in one month by managers 4, 4 and 7 give 2 for that month.
    /// Periods without sales get no key, and this overload reads the Vendas collection.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo) =>
        _virtualDatabase.Vendas
        .GroupBy(venda => getPeriodo(venda.Emissao), venda => venda.GerenteID)
        .Select(g => new { Periodo = g.Key, Gerentes = g.Distinct().Count() })
        .ToDictionary(x => x.Periodo, x => (object)x.Gerentes);

    /// <summary>
    /// Filters ForaPeriodo sales by the inclusive range before grouping. A period only partly
    /// inside the range therefore counts just the managers of its in-range sales.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal) =>
        _virtualDatabase.VendasForaPeriodo.Where(venda => venda.Emissao >= dataInicial && venda.Emissao <= dataFinal)
        .GroupBy(venda => getPeriodo(venda.Emissao), venda => venda.GerenteID)
        .Select(g => new { Periodo = g.Key, Gerentes = g.Distinct().Count() })
        .ToDictionary(x => x.Periodo, x => (object)x.Gerentes);

    /// <summary>
    /// Groups the given sales list the same way. Period keys rely on Periodo's equality, which
    /// GroupBy and ToDictionary both use.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos) =>
     vendas.GroupBy(venda => getPeriodo(venda.Emissao), venda => venda.GerenteID)
        .Select(g => new { Periodo = g.Key, Gerentes = g.Distinct().Count() })
        .ToDictionary(x => x.Periodo, x => (object)x.Gerentes);

    /// <summary>
    /// Any total other than exactly 1 takes the plural name, so 0 and 2 read as plural and only 1
    /// reads as singular. The chosen name is lowercased before insertion.
    /// </summary>
    public string GetAjudaTotal(double total)
    {
        var nome = total != 1 ? NomePlural : NomeSingular;
        return $"Há {FormatoTotal(total)} {nome.ToLower()} com vendas no período.";
    }
    /// <summary>
    /// Applies the same singular or plural choice. The average is shown with two decimals in the
    /// current culture, and the period name is inserted exactly as the caller passes it.
    /// </summary>
    public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
    {
        var nome = total != 1 ? NomePlural : NomeSingular;
        return $"Há vendas de {FormatoMedia(total)} {nome.ToLower()} por {nomePeriodo}, em média.";
    }
    /// <summary>
    /// The per-client average is computed by the caller; this method only picks the name form and
    /// formats the number with two decimals.
    /// </summary>
    public string GetAjudaMediaPorCliente(double total)
    {
        var nome = total != 1 ? NomePlural : NomeSingular;
        return $"Cada cliente compra, em média, de {FormatoMedia(total)} {nome.ToLower()}";
    }
}
