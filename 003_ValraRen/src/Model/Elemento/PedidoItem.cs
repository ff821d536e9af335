using ValraRen.Views.Controls.PopupSelecao;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using ValraRen.Views.Controls;

namespace ValraRen.Model.Elemento;

/// <summary>
/// Every method reads the shared Database tables when it is called, so results reflect what the
/// Database holds at that moment. Dictionary keys compare by Entidade's own equality. ToDictionary
/// throws ArgumentException when the same key is produced twice, for example when a sale ID
/// repeated in a sale table makes the join return one line twice.
/// </summary>
public class PedidoItem(Database virtualDatabase) : IElemento, IElementoFiltro
{
    /// <summary>
    /// This is the only state the class holds. Nothing is cached, so each query rebuilds its joins
    /// from this Database.
    /// </summary>
    private readonly Database _virtualDatabase = virtualDatabase;

    public string NomeSingular => "Item de pedido";
    public string NomePlural => "Itens de pedidos";
    /// <summary>
    /// Each read looks the key up again in the current WPF Application's resources. FindResource
    /// throws if the key is missing, and it needs Application.Current to be set, so this property
    /// can't be read outside a running WPF application.
    /// </summary>
    public ImageSource Icone => (ImageSource)System.Windows.Application.Current.FindResource("IconeItensPedido");
    public SolidColorBrush Cor => (SolidColorBrush)System.Windows.Application.Current.FindResource("CorIconeItensPedido");

    public bool PermiteHistorico => true;
    public bool PermiteFiltroDados => true;

    public eTipo? TipoBanco => eTipo.VendaProduto;

    public eTipoSelecao TipoElemento => eTipoSelecao.ItemDePedido;

    /// <summary>
    /// N0 rounds to a whole number with the current culture's group separator, so 1234.4 shows as
    /// 1,234 under en-US. FormatoMedia keeps two decimals, so 2.5 shows as 2.50.
    /// </summary>
    public Func<double, string> FormatoTotal => (valor) => string.Format("{0:N0}", valor);
    public Func<double, string> FormatoMedia => (valor) => string.Format("{0:N2}", valor);

    /// <summary>
    /// Every total here is a count of lines, which matches the int values boxed into the object
    /// results of GetTotalPorEntidade and GetTotalPorPeriodo.
    /// </summary>
    public Type Type => typeof(int);
    public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;
    public bool RankingInvertido => false;
    public eCategoriaElemento CategoriaElemento => eCategoriaElemento.ItemDePedido;
    public bool PossuiAcesso => true;
    public string Descricao => "Item de pedido, representa um produto dentro de um pedido";
    /// <summary>
    /// The short label reuses the plural name, so changing NomePlural also changes Sigla.
    /// </summary>
    public string Sigla => NomePlural;

    /// <summary>
    /// Returns lines with no join and no date filter, so lines whose VendaID matches no sale are
    /// still included.
    /// </summary>
    public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
    {
        // The false branch returns the VendasProduto table object as it is. The true branch's
        // query form is translated by C# into a Select, so callers get an enumerator rather than
        // the TodasVendasProduto table itself.
        if (!todasAsVendas)
            return _virtualDatabase.VendasProduto;
        else
        {
            var query = (from vp in _virtualDatabase.TodasVendasProduto
                         select vp);
            return query;
        }
    }

    /// <summary>
    /// Counts the plain VendasProduto table directly, with no join, so a line with no matching sale
    /// still counts.
    /// </summary>
    public double GetTotal()
    {
        return _virtualDatabase.VendasProduto.Count();
    }

    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetTotal(dataInicial, dataFinal, false);
    }

    /// <summary>
    /// Counts join rows of sale and line whose Emissao lies within dataInicial and dataFinal, with
    /// both ends included. Example: sale A emitted on dataInicial with 3 lines, plus sale B emitted
    /// after dataFinal with 2 lines, gives 3.
    /// </summary>
    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        IEnumerable<Venda> tabelaVenda;

        // The sale table and the line table are switched by the same flag, so the join always
        // pairs tables from the same set.
        if (!todasAsVendas)
            tabelaVenda = _virtualDatabase.VendasForaPeriodo;
        else
            tabelaVenda = _virtualDatabase.TodasVendas;

        IEnumerable<VendaProduto> tabelaVendasProdutosTotal;

        if (!todasAsVendas)
            tabelaVendasProdutosTotal = _virtualDatabase.VendasProdutoForaPeriodo;
        else
            tabelaVendasProdutosTotal = _virtualDatabase.TodasVendasProduto;

        // Count works on join rows, not distinct IDs. A sale ID that appears twice in tabelaVenda
        // makes each of its lines count twice, and a line whose VendaID matches no sale counts
        // zero times.
        var vendasComVendaEVendaProduto = (from venda in tabelaVenda
                                           join vendaProduto in tabelaVendasProdutosTotal
                                           on venda.ID equals vendaProduto.VendaID
                                           select new { venda, vendaProduto })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .Select(a => a.vendaProduto.ID);

        return vendasComVendaEVendaProduto.Count();
    }

    /// <summary>
    /// Only vendasProdutos is read and vendas is ignored. A null vendasProdutos throws
    /// NullReferenceException at Count, because the ! operator only silences the compiler's
    /// nullable warning.
    /// </summary>
    public double GetTotal(List<Venda>? vendas, List<VendaProduto>? vendasProdutos)
    {
        return vendasProdutos!.Count;
    }

    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
    {
        return GetVendasProdutosPorEntidade(false);
    }

    /// <summary>
    /// Each line becomes a key that maps to a one-element sequence holding that same line, so every
    /// group has exactly one member. No join is made, so lines without a sale are kept.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
    {
        IEnumerable<VendaProduto> tabelaVendasProduto;

        if (!todasAsVendas)
            tabelaVendasProduto = _virtualDatabase.VendasProduto;
        else
            tabelaVendasProduto = _virtualDatabase.TodasVendasProduto;

        // ToDictionary runs the query at once, so later changes to the tables don't affect the
        // returned dictionary. A line that appears twice in the table makes it throw.
        var query = tabelaVendasProduto.Select(x => new { VendaProduto = x, Itens = new VendaProduto[] { x }.AsEnumerable() })
                                       .ToDictionary(x => (Entidade)x.VendaProduto, x => x.Itens);

        return query;
    }

    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
    }

    /// <summary>
    /// Keeps the same one-to-one grouping, limited to lines whose sale's Emissao lies in the
    /// inclusive range. The inner join drops lines with no matching sale.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        IEnumerable<VendaProduto> tabelaVendasProdutoTotal;

        if (!todasAsVendas)
            tabelaVendasProdutoTotal = _virtualDatabase.VendasProdutoForaPeriodo;
        else
            tabelaVendasProdutoTotal = _virtualDatabase.TodasVendasProduto;

        IEnumerable<Venda> tabelaVendaTotal;

        if (!todasAsVendas)
            tabelaVendaTotal = _virtualDatabase.VendasForaPeriodo;
        else
            tabelaVendaTotal = _virtualDatabase.TodasVendas;

        var query = (from vendaProduto in tabelaVendasProdutoTotal
                     join venda in tabelaVendaTotal
                     on vendaProduto.VendaID equals venda.ID
                     where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                     select new { vendaProduto, venda })
                   .Select(x => new { VendaProduto = x.vendaProduto, Itens = new VendaProduto[] { x.vendaProduto }.AsEnumerable() })
                   .ToDictionary(x => (Entidade)x.VendaProduto, x => x.Itens);

        return query;
    }

    /// <summary>
    /// Applies no date filter, so the lists passed in decide the period. A null list makes
    /// Enumerable.Join throw ArgumentNullException as soon as the query is built.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda>? vendas, IEnumerable<VendaProduto>? vendasProdutos)
    {
        var query = (from vendaProduto in vendasProdutos!
                     join venda in vendas!
                     on vendaProduto.VendaID equals venda.ID
                     select new { venda, vendaProduto })
                    .Select(x => new { VendaProduto = x.vendaProduto, Itens = new VendaProduto[] { x.vendaProduto }.AsEnumerable() })
                    .ToDictionary(x => (Entidade)x.VendaProduto, x => x.Itens);

        return query;
    }

    /// <summary>
    /// Options picks both tables from the Database and returns them as a tuple. No date filter is
    /// applied here, so any limit has to come from the tables it returns.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
    {
        var resultado = options.GetTabelasVendasEVendasProdutos(_virtualDatabase);

        IEnumerable<Venda> tabelaVenda = resultado.Item1;

        IEnumerable<VendaProduto> tabelaVendaProduto = resultado.Item2;

        // Each value holds only the single parent sale of that line, not every sale that contains
        // the same product. Lines whose sale isn't in tabelaVenda get no key.
        var query = (from venda in tabelaVenda
                     join vendaProduto in tabelaVendaProduto
                     on venda.ID equals vendaProduto.VendaID
                     select new { venda, vendaProduto })
                     .Select(x => new { Entidade = (Entidade)x.vendaProduto, vendas = new Venda[] { x.venda }.AsEnumerable() })
                     .ToDictionary(x => x.Entidade, x => x.vendas);

        return query;
    }

    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
    {
        return GetVendasPorEntidade(false);
    }

    /// <summary>
    /// Maps each line to its parent sale from the plain or Todas tables. A line without a matching
    /// sale is left out, which differs from GetVendasProdutosPorEntidade(bool), where no join is
    /// made.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
    {
        IEnumerable<Venda> tabelaVenda;

        if (!todasAsVendas)
            tabelaVenda = _virtualDatabase.Vendas;
        else
            tabelaVenda = _virtualDatabase.TodasVendas;

        IEnumerable<VendaProduto> tabelaVendaProduto;

        if (!todasAsVendas)
            tabelaVendaProduto = _virtualDatabase.VendasProduto;
        else
            tabelaVendaProduto = _virtualDatabase.TodasVendasProduto;

        var query = (from venda in tabelaVenda
                     join vendaProduto in tabelaVendaProduto
                     on venda.ID equals vendaProduto.VendaID
                     select new { venda, vendaProduto })
                     .Select(x => new { Entidade = (Entidade)x.vendaProduto, vendas = new Venda[] { x.venda }.AsEnumerable() })
                     .ToDictionary(x => x.Entidade, x => x.vendas);

        return query;
    }

    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetVendasPorEntidade(dataInicial, dataFinal, false);
    }

    /// <summary>
    /// Date-range form: the where clause runs after the join, so only pairs whose sale was emitted
    /// within dataInicial..dataFinal, inclusive, reach ToDictionary.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        IEnumerable<Venda> tabelaVendaTotal;

        if (!todasAsVendas)
            tabelaVendaTotal = _virtualDatabase.VendasForaPeriodo;
        else
            tabelaVendaTotal = _virtualDatabase.TodasVendas;

        IEnumerable<VendaProduto> tabelaVendasProdutoTotal;

        if (!todasAsVendas)
            tabelaVendasProdutoTotal = _virtualDatabase.VendasProdutoForaPeriodo;
        else
            tabelaVendasProdutoTotal = _virtualDatabase.TodasVendasProduto;

        var query = (from venda in tabelaVendaTotal
                     join vendaProduto in tabelaVendasProdutoTotal
                     on venda.ID equals vendaProduto.VendaID
                     where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                     select new { venda, vendaProduto })
                    .Select(a => new { a.venda, a.vendaProduto })
                    .Select(x => new { Entidade = (Entidade)x.vendaProduto, vendas = new Venda[] { x.venda }.AsEnumerable() })
                    .ToDictionary(x => x.Entidade, x => x.vendas);

        return query;
    }

    /// <summary>
    /// Same pairing over caller-supplied lists with no date filter. A null list throws
    /// ArgumentNullException when Join is called.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda>? vendas, IEnumerable<VendaProduto>? vendasProdutos)
    {
        var query = (from venda in vendas!
                     join vendaProduto in vendasProdutos!
                     on venda.ID equals vendaProduto.VendaID
                     select new { venda, vendaProduto })
                     .Select(x => new { Entidade = (Entidade)x.vendaProduto, vendas = new Venda[] { x.venda }.AsEnumerable() })
                     .ToDictionary(x => x.Entidade, x => x.vendas);

        return query;
    }

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
    {
        return GetClientesPorEntidade(false);
    }

    /// <summary>
    /// Walks client to sale to line through two inner joins. A line gets a key only if its sale
    /// exists and that sale's ClienteID matches a row in the client table, and the value is that
    /// one client.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
    {
        IEnumerable<VirtualDatabase.DataModel.Cliente> tabelaCliente;

        if (!todasAsVendas)
            tabelaCliente = _virtualDatabase.Clientes;
        else
            tabelaCliente = _virtualDatabase.TodosClientes;

        IEnumerable<Venda> tabelaVenda;

        if (!todasAsVendas)
            tabelaVenda = _virtualDatabase.Vendas;
        else
            tabelaVenda = _virtualDatabase.TodasVendas;

        // This first join stays deferred. It runs only when ToDictionary enumerates query2, and it
        // runs against the tables chosen at that moment.
        var query = (from cliente in tabelaCliente
                     join venda in tabelaVenda
                     on cliente.ID equals venda.ClienteID
                     select new { cliente, venda });

        IEnumerable<VendaProduto> tabelaVendaProduto;

        // The line table follows the same flag as the client and sale tables, so all three joins
        // read from one consistent set.
        if (!todasAsVendas)
            tabelaVendaProduto = _virtualDatabase.VendasProduto;
        else
            tabelaVendaProduto = _virtualDatabase.TodasVendasProduto;

        var query2 = (from a in query
                      join vendaProduto in tabelaVendaProduto
                      on a.venda.ID equals vendaProduto.VendaID
                      select new { a.cliente, vendaProduto })
                      .Select(x => new { Entidade = (Entidade)x.vendaProduto, clientes = new VirtualDatabase.DataModel.Cliente[] { x.cliente }.AsEnumerable() })
                      .ToDictionary(x => x.Entidade, x => x.clientes);

        return query2;
    }

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetClientesPorEntidade(dataInicial, dataFinal, false);
    }

    /// <summary>
    /// The date form joins all three tables first and then filters on Emissao. The result is the
    /// same as filtering first, but pairs are also built for sales outside the range.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        IEnumerable<VirtualDatabase.DataModel.Cliente> tabelaClienteTotal;

        if (!todasAsVendas)
            tabelaClienteTotal = _virtualDatabase.ClientesForaPeriodo;
        else
            tabelaClienteTotal = _virtualDatabase.TodosClientes;

        IEnumerable<Venda> tabelaVendaTotal;

        if (!todasAsVendas)
            tabelaVendaTotal = _virtualDatabase.VendasForaPeriodo;
        else
            tabelaVendaTotal = _virtualDatabase.TodasVendas;

        var query = (from cliente in tabelaClienteTotal
                     join venda in tabelaVendaTotal
                     on cliente.ID equals venda.ClienteID
                     select new { cliente, venda });

        IEnumerable<VendaProduto> tabelaVendaProdutoTotal;

        if (!todasAsVendas)
            tabelaVendaProdutoTotal = _virtualDatabase.VendasProdutoForaPeriodo;
        else
            tabelaVendaProdutoTotal = _virtualDatabase.TodasVendasProduto;

        // A client repeated by ID in the client table would yield the same line twice and make
        // ToDictionary throw. The range check keeps both dataInicial and dataFinal.
        var query2 = (from a in query
                      join vendaProduto in tabelaVendaProdutoTotal
                      on a.venda.ID equals vendaProduto.VendaID
                      select new { a, vendaProduto })
                     .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
                     .Select(a => new { a.a.cliente, a.vendaProduto })
                     .Select(x => new { Entidade = (Entidade)x.vendaProduto, clientes = new VirtualDatabase.DataModel.Cliente[] { x.cliente }.AsEnumerable() })
                     .ToDictionary(x => x.Entidade, x => x.clientes);

        return query2;
    }

    /// <summary>
    /// The client table here is always ClientesForaPeriodo, whatever lists are passed. A line whose
    /// sale's ClienteID isn't in that table is left out.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda>? vendas, IEnumerable<VendaProduto>? vendasProdutos)
    {
        var query = (from a in (from cliente in _virtualDatabase.ClientesForaPeriodo
                                join venda in vendas!
                                on cliente.ID equals venda.ClienteID
                                select new { cliente, venda })
                     join vendaProduto in vendasProdutos!
                     on a.venda.ID equals vendaProduto.VendaID
                     select new { a, vendaProduto })
                     .Select(x => new { Entidade = (Entidade)x.vendaProduto, clientes = new VirtualDatabase.DataModel.Cliente[] { x.a.cliente }.AsEnumerable() })
                     .ToDictionary(x => x.Entidade, x => x.clientes);

        return query;
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
    {
        return GetTotalPorEntidade(elemento, false);
    }

    /// <summary>
    /// Counts the members of each group returned by elemento, so the set of keys and what they mean
    /// come from elemento and not from this class. When elemento is a PedidoItem, each group holds
    /// one line and every count is 1. Counts are stored as boxed int values.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
    {
        var query = (from vendaProduto in elemento.GetVendasProdutosPorEntidade(todasAsVendas)
                     select new
                     {
                         Entidade = vendaProduto.Key,
                         QuantidadeVendaProduto = vendaProduto.Value.Count()
                     })
                     .ToDictionary(x => x.Entidade, x => (object)x.QuantidadeVendaProduto);

        return query;
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
    }

    /// <summary>
    /// Passes the range and flag straight through, so elemento decides which tables and filter
    /// apply.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        var query = (from vendaProduto in elemento.GetVendasProdutosPorEntidade(dataInicial, dataFinal, todasAsVendas)
                     select new
                     {
                         Entidade = vendaProduto.Key,
                         QuantidadeVendaProduto = vendaProduto.Value.Count()
                     })
                     .ToDictionary(x => x.Entidade, x => (object)x.QuantidadeVendaProduto);

        return query;
    }

    /// <summary>
    /// The lists go to elemento unchanged. Null handling therefore depends on elemento; in
    /// PedidoItem's own overload a null list makes Join throw.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda>? vendas, IEnumerable<VendaProduto>? vendasProdutos)
    {
        var query = (from vendaProduto in elemento.GetVendasProdutosPorEntidade(vendas, vendasProdutos)
                     select new
                     {
                         Entidade = vendaProduto.Key,
                         QuantidadeVendaProduto = vendaProduto.Value.Count()
                     })
                     .ToDictionary(x => x.Entidade, x => (object)x.QuantidadeVendaProduto);

        return query;
    }

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
    {
        return GetQueryVendasProdutos(false);
    }

    /// <summary>
    /// Returns a deferred sequence of (entity, line) pairs, where the entity is the line itself
    /// cast to Entidade. Nothing is read until the sequence is enumerated, and each enumeration
    /// reads the table again.
    /// </summary>
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
    {
        IEnumerable<VendaProduto> tabelaVendaProduto;

        if (!todasAsVendas)
            tabelaVendaProduto = _virtualDatabase.VendasProduto;
        else
            tabelaVendaProduto = _virtualDatabase.TodasVendasProduto;

        var query = (from vendaProduto in tabelaVendaProduto
                     select new { vendaProduto })
                     .Select(x => ((Entidade)x.vendaProduto, x.vendaProduto));

        return query;
    }

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetQueryVendasProdutos(dataInicial, dataFinal, false);
    }

    /// <summary>
    /// Nothing is keyed here, so duplicates never throw. A sale ID repeated in the sale table just
    /// yields the same pair twice. The range includes both ends.
    /// </summary>
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        IEnumerable<Venda> tabelaVendaTotal;

        if (!todasAsVendas)
            tabelaVendaTotal = _virtualDatabase.VendasForaPeriodo;
        else
            tabelaVendaTotal = _virtualDatabase.TodasVendas;

        IEnumerable<VendaProduto> tabelaVendaProdutoTotal;

        if (!todasAsVendas)
            tabelaVendaProdutoTotal = _virtualDatabase.VendasProdutoForaPeriodo;
        else
            tabelaVendaProdutoTotal = _virtualDatabase.TodasVendasProduto;

        var query = (from venda in tabelaVendaTotal
                     join vendaProduto in tabelaVendaProdutoTotal
                     on venda.ID equals vendaProduto.VendaID
                     where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                     select new { venda, vendaProduto })
                     .Select(x => ((Entidade)x.vendaProduto, x.vendaProduto));

        return query;
    }

    /// <summary>
    /// The Join call runs when this method is called, so a null list throws ArgumentNullException
    /// here rather than on enumeration.
    /// </summary>
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda>? vendas, IEnumerable<VendaProduto>? vendasProdutos)
    {
        var query = (from venda in vendas!
                     join vendaProduto in vendasProdutos!
                     on venda.ID equals vendaProduto.VendaID
                     select new { venda, vendaProduto })
                     .Select(x => ((Entidade)x.vendaProduto, x.vendaProduto));

        return query;
    }

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
    {
        return GetQueryClientes(false);
    }

    /// <summary>
    /// Two deferred joins, line to sale to client, pair each line with its sale's client. A line is
    /// skipped when its sale is missing or that sale's client isn't in the client table.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
    {
        IEnumerable<VendaProduto> tabelaVendaProduto;

        if (!todasAsVendas)
            tabelaVendaProduto = _virtualDatabase.VendasProduto;
        else
            tabelaVendaProduto = _virtualDatabase.TodasVendasProduto;

        IEnumerable<Venda> tabelaVenda;

        if (!todasAsVendas)
            tabelaVenda = _virtualDatabase.Vendas;
        else
            tabelaVenda = _virtualDatabase.TodasVendas;

        var query = (from vendaProduto in tabelaVendaProduto
                     join venda in tabelaVenda
                     on vendaProduto.VendaID equals venda.ID
                     select new { vendaProduto, venda });

        IEnumerable<VirtualDatabase.DataModel.Cliente> tabelaCliente;

        if (!todasAsVendas)
            tabelaCliente = _virtualDatabase.Clientes;
        else
            tabelaCliente = _virtualDatabase.TodosClientes;

        // A client ID repeated in the client table yields one pair per matching client row for the
        // same line.
        var query2 = (from a in query
                      join cliente in tabelaCliente
                      on a.venda.ClienteID equals cliente.ID
                      select new { a, cliente })
                      .Select(x => ((Entidade)x.a.vendaProduto, x.cliente));

        return query2;
    }

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetQueryClientes(dataInicial, dataFinal, false);
    }

    /// <summary>
    /// Date form: all three tables switch on the flag, and the Emissao filter runs after both
    /// joins, on the combined rows.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        IEnumerable<VendaProduto> tabelaVendaProdutoTotal;

        if (!todasAsVendas)
            tabelaVendaProdutoTotal = _virtualDatabase.VendasProdutoForaPeriodo;
        else
            tabelaVendaProdutoTotal = _virtualDatabase.TodasVendasProduto;

        IEnumerable<Venda> tabelaVendaTotal;

        if (!todasAsVendas)
            tabelaVendaTotal = _virtualDatabase.VendasForaPeriodo;
        else
            tabelaVendaTotal = _virtualDatabase.TodasVendas;

        var query = (from vendaProduto in tabelaVendaProdutoTotal
                     join venda in tabelaVendaTotal
                     on vendaProduto.VendaID equals venda.ID
                     select new { vendaProduto, venda });

        IEnumerable<VirtualDatabase.DataModel.Cliente> tabelaClienteTotal;

        if (!todasAsVendas)
            tabelaClienteTotal = _virtualDatabase.ClientesForaPeriodo;
        else
            tabelaClienteTotal = _virtualDatabase.TodosClientes;

        var query2 = (from a in query
                      join cliente in tabelaClienteTotal
                      on a.venda.ClienteID equals cliente.ID
                      select new { a, cliente })
                      .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
                      .Select(x => new { Entidade = (Entidade)x.a.vendaProduto, x.cliente })
                      .Select(x => (x.Entidade, x.cliente));

        return query2;
    }

    /// <summary>
    /// The lists supply lines and sales, but clients always come from ClientesForaPeriodo, so a
    /// sale whose client isn't there drops its lines.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda>? vendas, IEnumerable<VendaProduto>? vendasProdutos)
    {
        var query = (from a in (from vendaProduto in vendasProdutos!
                                join venda in vendas!
                                 on vendaProduto.VendaID equals venda.ID
                                select new { vendaProduto, venda })
                     join cliente in _virtualDatabase.ClientesForaPeriodo
                     on a.venda.ClienteID equals cliente.ID
                     select new { a, cliente })
                     .Select(x => ((Entidade)x.a.vendaProduto, x.cliente));

        return query;
    }

    /// <summary>
    /// Groups lines by the period getPeriodo assigns to their sale's Emissao, then counts each
    /// group. getPeriodo is called once per joined line, and groups merge by Periodo equality.
    /// Periods with no lines get no key. Example: if two sales map to the same Periodo and hold 2
    /// and 3 lines, that key gets 5.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
    {
        var query = (from vendaProduto in _virtualDatabase.Vendas
                     .Join(_virtualDatabase.VendasProduto, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                     group vendaProduto.vendaProduto.ID by getPeriodo(vendaProduto.venda.Emissao) into g
                     select new { Periodo = g.Key, ItensPedidos = g.Count() })
                     .ToDictionary(x => x.Periodo, x => (object)x.ItensPedidos);

        return query;
    }

    /// <summary>
    /// The date filter runs before grouping, so getPeriodo never sees an Emissao outside
    /// dataInicial..dataFinal, and periods entirely outside the range don't appear.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
    {
        var query = (from vendaProduto in _virtualDatabase.VendasForaPeriodo
                     .Join(_virtualDatabase.VendasProdutoForaPeriodo, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                     .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                     group vendaProduto.vendaProduto.ID by getPeriodo(vendaProduto.venda.Emissao) into g
                     select new { Periodo = g.Key, ItensPedidos = g.Count() })
                     .ToDictionary(x => x.Periodo, x => (object)x.ItensPedidos);

        return query;
    }

    /// <summary>
    /// Groups the caller's lists with no date filter. A null list throws ArgumentNullException at
    /// the Join call.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda>? vendas, List<VendaProduto>? vendasProdutos)
    {
        var query = (from vendaProduto in vendas!
                     .Join(vendasProdutos!, venda => venda.ID, vendaProduto => vendaProduto.VendaID, (venda, vendaProduto) => new { venda, vendaProduto })
                     group vendaProduto.vendaProduto.ID by getPeriodo(vendaProduto.venda.Emissao) into g
                     select new { Periodo = g.Key, ItensPedidos = g.Count() })
                     .ToDictionary(x => x.Periodo, x => (object)x.ItensPedidos);

        return query;
    }

    /// <summary>
    /// The singular name is chosen only when total is exactly 1. Any other value, including 0, uses
    /// the plural, and ToLower uses the current culture.
    /// </summary>
    public string GetAjudaTotal(double total) => $"Foram vendidos {FormatoTotal(total)} {(total == 1 ? NomeSingular : NomePlural).ToLower()} no período.";

    /// <summary>
    /// The mean is shown with two decimals through FormatoMedia, and nomePeriodo is inserted
    /// exactly as given.
    /// </summary>
    public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo) => $"São vendidos, em média, {FormatoMedia(total)} {(total == 1 ? NomeSingular : NomePlural).ToLower()} por {nomePeriodo}.";

    /// <summary>
    /// Uses the same rule: singular only for exactly 1, so an average of 1.00 shown from 0.999
    /// still reads as plural.
    /// </summary>
    public string GetAjudaMediaPorCliente(double total)
    {
        string nome = total == 1 ? NomeSingular : NomePlural;

        return $"Cada cliente gera, em média, {FormatoMedia(total)} {nome.ToLower()}";
    }
}
