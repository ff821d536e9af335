/*
 * Exposes one numeric field of each sale as a countable element: TipoBanco selects a slot in the
 * sale's Campos array through Venda.CamposPosicao, and that slot's value is matched against the ID
 * of the entities that subclasses return from their three tables. Subclasses supply the type,
 * icon, color and tables, and the base class does every join, grouping and count against the
 * shared database. Most queries come in three overloads. A todasAsVendas flag chooses between the
 * default collections and the full ones, an inclusive date range filters on Emissao, and some
 * overloads take caller-supplied sale lists. Totals count distinct field IDs rather than sales.
 */
using ValraRen.Views.Controls.PopupSelecao;
using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media;

namespace ValraRen.Model.Elemento;

public abstract class VendaCampo : IElemento, IElementoFiltro
{
    /// <summary>
    /// Set once by the constructor; every table, sale, sale-item and customer collection used below
    /// is read from this instance.
    /// </summary>
    readonly Database _virtualDatabase;

    public abstract eTipo? TipoBanco { get; }
    public abstract Views.Controls.PopupSelecao.eTipoSelecao TipoElemento { get; }
    public abstract ImageSource Icone { get; }
    public abstract SolidColorBrush Cor { get; }

    /// <summary>
    /// Default entity set, used when neither a date range nor todasAsVendas is given;
    /// GetTabelaTotal serves todasAsVendas and most caller-list overloads, GetTabelaForaPeriodo
    /// serves date-range queries.
    /// </summary>
    public abstract IEnumerable<Entidade> GetTabela(Database database);
    public abstract IEnumerable<Entidade> GetTabelaTotal(Database database);
    public abstract IEnumerable<Entidade> GetTabelaForaPeriodo(Database database);

    /// <summary>
    /// Reads the field value from the sale's Campos at the position mapped for TipoBanco, e.g. a
    /// mapped position 2 with Campos[2] = 17 gives 17; when the type has no mapped position every
    /// sale yields 0, so all of them collapse into a single distinct ID.
    /// </summary>
    Func<Venda, int> GetCampoID => venda => !Venda.CamposPosicao.ContainsKey(TipoBanco.Value) ? 0 
        : venda.Campos[Venda.CamposPosicao[TipoBanco.Value]];

    /// <summary>
    /// Both names fall back to an empty string when TipoBanco is null; otherwise they come from the
    /// database's descriptions of the type.
    /// </summary>
    public string NomeSingular => TipoBanco == null ? "" : _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value);
    public string NomePlural => TipoBanco == null ? "" : _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value);

    public bool PermiteHistorico => true;

    public bool PermiteFiltroDados => true;

    /// <summary>
    /// N0 rounds to a whole number and N2 to two decimals, both with the current culture's
    /// separators, so 1234.567 becomes "1,235" and "1,234.57" under an English culture.
    /// </summary>
    public Func<double, string> FormatoTotal => valor => $"{valor:N0}";
    public Func<double, string> FormatoMedia => valor => $"{valor:N2}";

    public Type Type => typeof(int);

    public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;
    public bool RankingInvertido => false;

    /// <summary>
    /// First throws InvalidOperationException when no registered type has TipoColuna equal to
    /// TipoBanco, so the database must hold an entry for every subclass's type.
    /// </summary>
    public bool PossuiAcesso => _virtualDatabase.Tipos.First(x => x.TipoColuna == TipoBanco).Ativo;

    public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDePedido;

    public string Descricao => "Informação atrelada ao pedido";

    /// <summary>
    /// Reuses the plural display name, so it is empty when TipoBanco is null.
    /// </summary>
    public string Sigla => NomePlural;

    public VendaCampo(Database virtualDatabase)
    {
        _virtualDatabase = virtualDatabase;
    }

    public IEnumerable<Entidade> GetEntidades(bool todasAsVendas) => todasAsVendas ? GetTabelaTotal(_virtualDatabase)
        : GetTabela(_virtualDatabase);

    /// <summary>
    /// Counts rows of the default table itself, not distinct IDs seen in sales, so entities without
    /// sales still count here.
    /// </summary>
    public double GetTotal() => GetTabela(_virtualDatabase).Count();

    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal) => GetTotal(dataInicial, dataFinal, false);

    /// <summary>
    /// Without todasAsVendas it reads VendasForaPeriodo so that the given range, inclusive at both
    /// ends, decides which sales count; sales with field IDs 5, 5 and 8 give a total of 2.
    /// </summary>
    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => (!todasAsVendas ? _virtualDatabase.VendasForaPeriodo
        : _virtualDatabase.TodasVendas)
        .Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal)
        .Select(GetCampoID)
        .Distinct()
        .Count();

    /// <summary>
    /// Counts distinct field IDs over exactly the sales passed in; an empty list gives 0.
    /// </summary>
    public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos) => vendas
        .Select(GetCampoID)
        .Distinct()
        .Count();

    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade() => GetVendasProdutosPorEntidade(false);

    /// <summary>
    /// Inner joins link entity ID to the sale's field ID and then sale ID to VendaProduto.VendaID,
    /// so entities with no sale or no item are absent from the result; grouping by entity makes
    /// each key unique before ToDictionary.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas) => (todasAsVendas ? GetTabelaTotal(_virtualDatabase)
        : GetTabela(_virtualDatabase))
        .Join(!todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas, VendaCampo => VendaCampo.ID, venda => GetCampoID(venda),
            (VendaCampo, venda) => new { VendaCampo, venda })
        .Join(!todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto, a => a.venda.ID, vendaProduto => vendaProduto.VendaID,
            (a, vendaProduto) => new { a, vendaProduto })
        .GroupBy(a => a.a.VendaCampo, a => a.vendaProduto)
        .Select(g => new { VendaCampo = g.Key, VendasProdutos = g.Select(x => x) })
        .ToDictionary(x => x.VendaCampo, x => x.VendasProdutos);

    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal) => GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);

    /// <summary>
    /// The date filter runs after both joins and tests the sale's Emissao inclusively, so an entity
    /// whose sales all fall outside the range drops out entirely.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => (todasAsVendas ? GetTabelaTotal(_virtualDatabase)
        : GetTabelaForaPeriodo(_virtualDatabase))
        .Join(!todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas, VendaCampo => VendaCampo.ID, venda => GetCampoID(venda),
            (VendaCampo, venda) => new { VendaCampo, venda })
        .Join(!todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto, a => a.venda.ID, vendaProduto => vendaProduto.VendaID,
            (a, vendaProduto) => new { a, vendaProduto })
        .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
        .GroupBy(a => a.a.VendaCampo, a => a.vendaProduto)
        .Select(g => new { VendaCampo = g.Key, VendasProdutos = g.Select(x => x) })
        .ToDictionary(x => x.VendaCampo, x => x.VendasProdutos);

    /// <summary>
    /// Caller-supplied sales and items are always matched against the total table, so any entity
    /// referenced by those sales can appear, whatever the current period.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => GetTabelaTotal(_virtualDatabase)
        .Join(vendas, VendaCampo => VendaCampo.ID, venda => GetCampoID(venda), (VendaCampo, venda) => new { VendaCampo, venda })
        .Join(vendasProdutos, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => new { a, vendaProduto })
        .GroupBy(a => a.a.VendaCampo as Entidade, a => a.vendaProduto)
        .Select(g => new { VendaCampo = g.Key, VendasProdutos = g.Select(x => x) })
        .ToDictionary(x => x.VendaCampo, x => x.VendasProdutos);

    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade() => GetVendasPorEntidade(false);

    /// <summary>
    /// Same pairing as the sale-item version but stops at sales; each entity maps to every joined
    /// sale carrying its ID.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas) => (todasAsVendas ? GetTabelaTotal(_virtualDatabase)
        : GetTabela(_virtualDatabase))
        .Join(!todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas, VendaCampo => VendaCampo.ID, venda => GetCampoID(venda),
            (VendaCampo, venda) => new { VendaCampo, venda })
        .GroupBy(a => a.VendaCampo, a => a.venda)
        .Select(g => new { VendaCampo = g.Key, Vendas = g.Select(x => x) })
        .ToDictionary(x => x.VendaCampo, x => x.Vendas);

    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal) => GetVendasPorEntidade(dataInicial, dataFinal, false);

    /// <summary>
    /// Uses the sets not limited by the main period and then keeps only sales whose Emissao lies
    /// within the given bounds, inclusive.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => (todasAsVendas ? GetTabelaTotal(_virtualDatabase)
        : GetTabelaForaPeriodo(_virtualDatabase))
        .Join(!todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas, VendaCampo => VendaCampo.ID, venda => GetCampoID(venda),
            (VendaCampo, venda) => new { VendaCampo, venda })
        .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
        .GroupBy(a => a.VendaCampo, a => a.venda)
        .Select(g => new { VendaCampo = g.Key, Vendas = g.Select(x => x) })
        .ToDictionary(x => x.VendaCampo, x => x.Vendas);

    /// <summary>
    /// Matches the given sales against the total table.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => GetTabelaTotal(_virtualDatabase)
        .Join(vendas, VendaCampo => VendaCampo.ID, venda => GetCampoID(venda), (VendaCampo, venda) => new { VendaCampo, venda })
        .GroupBy(a => a.VendaCampo, a => a.venda)
        .Select(g => new { VendaCampo = g.Key, Vendas = g.Select(x => x) })
        .ToDictionary(x => x.VendaCampo, x => x.Vendas);

    /// <summary>
    /// The options object decides which sale collection is read from the database; entities are
    /// always taken from the total table.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
    {
        var vendas = options.GetTabelaVendas(_virtualDatabase);
        return GetTabelaTotal(_virtualDatabase)
            .Join(vendas, VendaCampo => VendaCampo.ID, venda => GetCampoID(venda), (VendaCampo, venda) => new { VendaCampo, venda })
            .GroupBy(a => a.VendaCampo, a => a.venda)
            .Select(g => new { VendaCampo = g.Key, Vendas = g.Select(x => x) })
            .ToDictionary(x => x.VendaCampo, x => x.Vendas);
    }

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade() => GetClientesPorEntidade(false);

    /// <summary>
    /// Second join maps the sale's ClienteID to a customer, so a customer with several sales under
    /// the same entity is listed once per sale.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas) => (todasAsVendas ? GetTabelaTotal(_virtualDatabase)
        : GetTabela(_virtualDatabase))
        .Join(!todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas, VendaCampo => VendaCampo.ID, venda => GetCampoID(venda),
            (VendaCampo, venda) => new { VendaCampo, venda })
        .Join(!todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes, a => a.venda.ClienteID, cliente => cliente.ID,
            (a, cliente) => new { a, cliente })
        .GroupBy(a => a.a.VendaCampo, a => a.cliente)
        .Select(g => new { VendaCampo = g.Key, Clientes = g.Select(x => x) })
        .ToDictionary(x => x.VendaCampo, x => x.Clientes);

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal) => GetClientesPorEntidade(dataInicial, dataFinal, false);

    /// <summary>
    /// Customers come from ClientesForaPeriodo unless todasAsVendas is set; the Emissao range is
    /// applied after the joins.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => (todasAsVendas ? GetTabelaTotal(_virtualDatabase)
        : GetTabelaForaPeriodo(_virtualDatabase))
        .Join(!todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas, VendaCampo => VendaCampo.ID, venda => GetCampoID(venda),
            (VendaCampo, venda) => new { VendaCampo, venda })
        .Join(!todasAsVendas ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes, a => a.venda.ClienteID, cliente => cliente.ID,
            (a, cliente) => new { a, cliente })
        .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
        .GroupBy(a => a.a.VendaCampo, a => a.cliente)
        .Select(g => new { VendaCampo = g.Key, Clientes = g.Select(x => x) })
        .ToDictionary(x => x.VendaCampo, x => x.Clientes);

    /// <summary>
    /// Matches the given sales against the out-of-period table and customer set, so sales whose
    /// field or customer is missing from those sets are dropped.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => GetTabelaForaPeriodo(_virtualDatabase)
        .Join(vendas, VendaCampo => VendaCampo.ID, venda => GetCampoID(venda), (VendaCampo, venda) => new { VendaCampo, venda })
        .Join(_virtualDatabase.ClientesForaPeriodo, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
        .GroupBy(a => a.a.VendaCampo, a => a.cliente)
        .Select(g => new { VendaCampo = g.Key, Clientes = g.Select(x => x) })
        .ToDictionary(x => x.VendaCampo, x => x.Clientes);

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
    {
        return GetTotalPorEntidade(elemento, false);
    }

    /// <summary>
    /// Takes another element's sales per entity and, for each entity, counts distinct values of
    /// this field among those sales; sales with field IDs 4, 4 and 9 give 2. The count is boxed to
    /// object to fit the shared dictionary type.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
    {
        return elemento.GetVendasPorEntidade(todasAsVendas).Select(x => new { x.Key, VendasCampos = x.Value.Select(GetCampoID).Distinct().Count() }).ToDictionary(x => x.Key, x => (object)x.VendasCampos);
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
    }

    /// <summary>
    /// Same counting as the overload without dates, over the other element's sales within the
    /// inclusive range.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        return elemento.GetVendasPorEntidade(dataInicial, dataFinal, todasAsVendas).Select(x => new { x.Key, VendasCampos = x.Value.Select(GetCampoID).Distinct().Count() }).ToDictionary(x => x.Key, x => (object)x.VendasCampos);
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        // Distinct count of this field over each entity's sales, as grouped by the other element
        // from the given lists.
        return elemento.GetVendasPorEntidade(vendas, vendasProdutos).Select(x => new { x.Key, VendasCampos = x.Value.Select(GetCampoID).Distinct().Count() }).ToDictionary(x => x.Key, x => (object)x.VendasCampos);
    }

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos() => GetQueryVendasProdutos(false);

    /// <summary>
    /// Flat, ungrouped pairs, one per sale item; the query stays lazy and is re-run on each
    /// enumeration.
    /// </summary>
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas) => (todasAsVendas ? GetTabelaTotal(_virtualDatabase)
        : GetTabela(_virtualDatabase))
        .Join(!todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas, VendaCampo => VendaCampo.ID, venda => GetCampoID(venda),
            (VendaCampo, venda) => new { VendaCampo, venda })
        .Join(!todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto, a => a.venda.ID, vendaProduto => vendaProduto.VendaID,
            (a, vendaProduto) => (a.VendaCampo, vendaProduto));

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal) => GetQueryVendasProdutos(dataInicial, dataFinal, false);

    /// <summary>
    /// Emits one pair per joined sale item whose sale Emissao is within the bounds.
    /// </summary>
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => (todasAsVendas ? GetTabelaTotal(_virtualDatabase)
        : GetTabelaForaPeriodo(_virtualDatabase))
        .Join(!todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas, VendaCampo => VendaCampo.ID, venda => GetCampoID(venda),
            (VendaCampo, venda) => new { VendaCampo, venda })
        .Join(!todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto, a => a.venda.ID, vendaProduto => vendaProduto.VendaID,
            (a, vendaProduto) => new { a, vendaProduto })
        .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
        .Select(a => (a.a.VendaCampo, a.vendaProduto));

    /// <summary>
    /// Pairs come from the out-of-period table joined with the given sales and items.
    /// </summary>
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => GetTabelaForaPeriodo(_virtualDatabase)
        .Join(vendas, VendaCampo => VendaCampo.ID, venda => GetCampoID(venda), (VendaCampo, venda) => new { VendaCampo, venda })
        .Join(vendasProdutos, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => (a.VendaCampo, vendaProduto));

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes() => GetQueryClientes(false);

    /// <summary>
    /// Grouping on an anonymous (entity, customer) key removes repeats, because anonymous types
    /// compare member by member; a customer who bought twice under one entity appears once.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas) => (todasAsVendas ? GetTabelaTotal(_virtualDatabase)
        : GetTabela(_virtualDatabase))
        .Join(!todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas, VendaCampo => VendaCampo.ID, venda => GetCampoID(venda),
            (VendaCampo, venda) => new { VendaCampo, venda })
        .Join(!todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes, a => a.venda.ClienteID, cliente => cliente.ID,
            (a, cliente) => new { a, cliente })
        .GroupBy(a => new { VendaCampo = a.a.VendaCampo as Entidade, cliente = a.cliente }, a => a.a.venda)
        .Select(g => (g.Key.VendaCampo, g.Key.cliente));

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal) => GetQueryClientes(dataInicial, dataFinal, false);

    /// <summary>
    /// Unlike the overload without dates, this does not group, so a customer appears once for each
    /// qualifying sale.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => (todasAsVendas ? GetTabelaTotal(_virtualDatabase)
        : GetTabelaForaPeriodo(_virtualDatabase))
        .Join(!todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas, VendaCampo => VendaCampo.ID, venda => GetCampoID(venda),
            (VendaCampo, venda) => new { VendaCampo, venda })
        .Join(!todasAsVendas ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes, a => a.venda.ClienteID, cliente => cliente.ID,
            (a, cliente) => new { a, cliente })
        .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
        .Select(a => (a.a.VendaCampo, a.cliente));

    /// <summary>
    /// One pair per joined sale and customer, with no deduplication.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => GetTabelaForaPeriodo(_virtualDatabase)
        .Join(vendas, VendaCampo => VendaCampo.ID, venda => GetCampoID(venda), (VendaCampo, venda) => new { VendaCampo, venda })
        .Join(_virtualDatabase.ClientesForaPeriodo, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => (a.VendaCampo, cliente));

    /// <summary>
    /// Groups the default sales by the period returned for each Emissao and counts distinct field
    /// IDs per period; grouping and dictionary keys rely on Periodo's equality.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo) => _virtualDatabase.Vendas
        .GroupBy(venda => getPeriodo(venda.Emissao), venda => GetCampoID(venda))
        .Select(g => new { Periodo = g.Key, Campo = g.Distinct().Count() })
        .ToDictionary(x => x.Periodo, x => (object)x.Campo);

    /// <summary>
    /// Filters the out-of-period sales to the inclusive range before grouping, so only periods
    /// containing at least one sale appear.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal) => _virtualDatabase.VendasForaPeriodo
        .Where(venda => venda.Emissao >= dataInicial && venda.Emissao <= dataFinal)
        .GroupBy(venda => getPeriodo(venda.Emissao), venda => GetCampoID(venda))
        .Select(g => new { Periodo = g.Key, Campo = g.Distinct().Count() })
        .ToDictionary(x => x.Periodo, x => (object)x.Campo);

    /// <summary>
    /// Groups exactly the given sales by period.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos) => vendas
        .GroupBy(venda => getPeriodo(venda.Emissao), venda => GetCampoID(venda))
        .Select(g => new { Periodo = g.Key, Campo = g.Distinct().Count() })
        .ToDictionary(x => x.Periodo, x => (object)x.Campo);

    /// <summary>
    /// Uses the singular name only when the total is exactly 1, e.g. 1 gives the singular and 3 the
    /// plural, then lower-cases it before building the sentence.
    /// </summary>
    public string GetAjudaTotal(double total)
    {
        var nome = total == 1 ? NomeSingular : NomePlural;
        return $"Há {FormatoTotal(total)} {nome.ToLower()} com vendas no período.";
    }

    /// <summary>
    /// The choice of name tests for an exact 1, so an average such as 1.2 takes the plural while
    /// the number shows two decimals.
    /// </summary>
    public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo)
    {
        var nome = total == 1 ? NomeSingular : NomePlural;
        return $"Há vendas para {FormatoMedia(total)} {nome.ToLower()} por {nomePeriodo}, em média.";
    }

    /// <summary>
    /// Formats the average with two decimals and lower-cases the chosen name.
    /// </summary>
    public string GetAjudaMediaPorCliente(double total)
    {
        var nome = total == 1 ? NomeSingular : NomePlural;
        return $"Cada cliente compra, em média, de {FormatoMedia(total)} {nome.ToLower()}.";
    }
}
