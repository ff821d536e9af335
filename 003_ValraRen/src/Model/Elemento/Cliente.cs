using System.Data;
using System.Windows;
using System.Windows.Media;

using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls.PopupSelecao;
using Cyreren.Services.Model;
using ClienteBanco = ValraRen.VirtualDatabase.DataModel.Cliente;

namespace ValraRen.Model.Elemento;

/// <summary>
/// Customer element for the IElemento and IElementoFiltro contracts; its only state is the database
/// reference, so each call reads whatever the database collections hold at that moment.
/// </summary>
public class Cliente : IElemento, IElementoFiltro
{
    #region IElemento
    /// <summary>
    /// Source of every collection queried below; set once in the constructor and never reassigned.
    /// </summary>
    private readonly Database _virtualDatabase;
    /// <summary>
    /// TipoBanco always returns eTipo.Cliente in this class, so the name always comes from the
    /// database description and the empty-string branch is not reached.
    /// </summary>
    public String NomeSingular { get { return TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value) : ""; } }
    public String NomePlural { get { return TipoBanco.HasValue ? _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value) : ""; } }
    /// <summary>
    /// Looked up in the application resources on every read, which needs Application.Current to be
    /// set; FindResource throws when the key is not found.
    /// </summary>
    public ImageSource Icone { get { return (ImageSource)Application.Current.FindResource("IconeClientes"); } }
    public SolidColorBrush Cor { get { return (SolidColorBrush)Application.Current.FindResource("CorIconeClientes"); } }
    public Boolean PermiteHistorico { get { return true; } }
    public Boolean PermiteFiltroDados { get { return true; } }
    public eTipo? TipoBanco { get { return eTipo.Cliente; } }
    public eTipoSelecao TipoElemento { get { return eTipoSelecao.Cliente; } }
    /// <summary>
    /// N0 rounds to a whole number and uses the current culture's group separator, e.g. 1234.6
    /// gives "1,235" under en-US.
    /// </summary>
    public Func<double, string> FormatoTotal { get { return valor => $"{valor:N0}"; } }
    /// <summary>
    /// N2 keeps two decimals, e.g. 2.5 gives "2.50" under en-US.
    /// </summary>
    public Func<double, string> FormatoMedia { get { return valor => $"{valor:N2}"; } }
    public Type Type { get { return typeof(Int32); } }
    public Boolean RankingInvertido { get { return false; } }
    public eEstiloTotalColuna EstiloTotalColuna { get { return eEstiloTotalColuna.Numerico; } }
    public eCategoriaElemento CategoriaElemento { get { return eCategoriaElemento.Cliente; } }
    public Boolean PossuiAcesso { get { return true; } }
    public String Descricao { get { return "Clientes"; } }
    /// <summary>
    /// Shares the plural description, so it follows the database type name.
    /// </summary>
    public String Sigla { get { return NomePlural; } }
    #endregion IElemento
    #region Utilitarios
    public Cliente(Database virtualDatabase)
    {
        _virtualDatabase = virtualDatabase;
    }

    public IEnumerable<Entidade> GetEntidades(Boolean todasAsVendas)
    {
        IEnumerable<Entidade> entidades;
        if (todasAsVendas)
            entidades = _virtualDatabase.TodosClientes;
        else
            entidades = _virtualDatabase.Clientes;

        return entidades;
    }

    /// <summary>
    /// Counts every row of Clientes, whether or not the customer has a sale, unlike the dated
    /// overloads that count customers through their sales.
    /// </summary>
    public double GetTotal()
    {
        return _virtualDatabase.Clientes.Count();
    }

    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetTotal(dataInicial, dataFinal, false);
    }

    /// <summary>
    /// Counts distinct ClienteID among sales whose Emissao lies in the inclusive range; e.g. sales
    /// in range for customers 4, 4 and 9 give 2. Without the flag the sales come from
    /// VendasForaPeriodo, not Vendas.
    /// </summary>
    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, Boolean todasAsVendas)
    {
        IEnumerable<Venda> vendas;
        if (todasAsVendas)
            vendas = _virtualDatabase.TodasVendas;
        else
            vendas = _virtualDatabase.VendasForaPeriodo;

        return vendas.Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal).Select(x => x.ClienteID).Distinct().Count();
    }

    /// <summary>
    /// Distinct ClienteID count over the given sales, with no date filter.
    /// </summary>
    public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        return vendas.Select(x => x.ClienteID).Distinct().Count();
    }

    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
    {
        return GetVendasProdutosPorEntidade(false);
    }

    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(Boolean todasAsVendas)
    {
        IEnumerable<ClienteBanco> clientes;
        if (todasAsVendas)
            clientes = _virtualDatabase.TodosClientes;
        else
            clientes = _virtualDatabase.Clientes;

        IEnumerable<Venda> vendas;
        if (todasAsVendas)
            vendas = _virtualDatabase.TodasVendas;
        else
            vendas = _virtualDatabase.Vendas;

        // Inner join: customers with no sale and sales whose ClienteID matches no customer are
        // dropped here.
        var agrupamentoVendas = clientes.Join(
                vendas,
                cliente => cliente.ID,
                venda => venda.ClienteID,
                (cliente, venda) => new { cliente, venda });

        IEnumerable<VendaProduto> vendasProdutos;
        if (todasAsVendas)
            vendasProdutos = _virtualDatabase.TodasVendasProduto;
        else
            vendasProdutos = _virtualDatabase.VendasProduto;

        // A second inner join on VendaID drops sales with no items; e.g. customer 7 with sales 10
        // (items a, b) and 11 (item c) yields three rows, all carrying customer 7.
        var consultaBase = agrupamentoVendas.Join(
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a, vendaProduto });

        // One group per customer object, whose values are the items of all its sales in join
        // order, so the example above maps customer 7 to a, b, c.
        var agrupamentoVendasProdutos = consultaBase.GroupBy(x => x.a.cliente, x => x.vendaProduto);

        return agrupamentoVendasProdutos.Select(g => new { Cliente = g.Key, VendasProdutos = g.Select(x => x) })
                                        .ToDictionary(x => (Entidade)x.Cliente, x => x.VendasProdutos);
    }

    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
    }

    /// <summary>
    /// Same two joins as the undated overload, but without the flag it reads the ForaPeriodo
    /// collections and then filters by date.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, Boolean todasAsVendas)
    {
        IEnumerable<ClienteBanco> clientes;
        if (todasAsVendas)
            clientes = _virtualDatabase.TodosClientes;
        else
            clientes = _virtualDatabase.ClientesForaPeriodo;

        IEnumerable<Venda> vendas;
        if (todasAsVendas)
            vendas = _virtualDatabase.TodasVendas;
        else
            vendas = _virtualDatabase.VendasForaPeriodo;

        var agrupamentoVendas = clientes.Join(
                vendas,
                cliente => cliente.ID,
                venda => venda.ClienteID,
                (cliente, venda) => new { cliente, venda });

        IEnumerable<VendaProduto> vendasProdutos;
        if (todasAsVendas)
            vendasProdutos = _virtualDatabase.TodasVendasProduto;
        else
            vendasProdutos = _virtualDatabase.VendasProdutoForaPeriodo;

        // The filter tests the sale's Emissao after both joins, keeping an item only when its sale
        // falls between dataInicial and dataFinal inclusive; if dataInicial is after dataFinal
        // nothing passes and the dictionary is empty.
        var consultaBase = agrupamentoVendas.Join(
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a, vendaProduto }).Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal);

        var agrupamentoVendasProdutos = consultaBase.GroupBy(x => x.a.cliente, x => x.vendaProduto);

        return agrupamentoVendasProdutos.Select(g => new { Cliente = g.Key, VendasProdutos = g.Select(x => x) })
                                        .ToDictionary(x => (Entidade)x.Cliente, x => x.VendasProdutos);
    }

    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        var agrupamentoVendas = _virtualDatabase.TodosClientes.Join(
                vendas,
                cliente => cliente.ID,
                venda => venda.ClienteID,
                (cliente, venda) => new { cliente, venda });

        var consultaBase = agrupamentoVendas.Join(
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a, vendaProduto });

        var agrupamentoVendasProdutos = consultaBase.GroupBy(x => x.a.cliente, x => x.vendaProduto);

        return agrupamentoVendasProdutos.Select(g => new { Cliente = g.Key, VendasProdutos = g.Select(x => x) })
                                        .ToDictionary(x => (Entidade)x.Cliente, x => x.VendasProdutos);
    }

    /// <summary>
    /// The options object chooses both the sale table and the customer table; customers with no
    /// sale in the chosen table get no entry.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
    {
        var tabelaVendas = options.GetTabelaVendas(_virtualDatabase);

        var agrupamento = options.GetTabela<ClienteBanco>(_virtualDatabase).Join(
            tabelaVendas,
            cliente => cliente.ID,
            venda => venda.ClienteID,
            (cliente, venda) => new { cliente, venda });

        var consultaAgrupadaPorEntidade = agrupamento.GroupBy(a => a.cliente, a => a.venda);
        // Each customer maps to its sales in join order, cast to Entidade for the key.
        return consultaAgrupadaPorEntidade.Select(g => new { Cliente = g.Key, Vendas = g.Select(x => x) }).ToDictionary(x => (Entidade)x.Cliente, x => x.Vendas);
    }

    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetVendasPorEntidade(dataInicial, dataFinal, false);
    }

    /// <summary>
    /// Single-join form of the dated item query: customers meet sales on ClienteID, the inclusive
    /// Emissao filter runs before grouping, and customers without a sale in range are absent.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, Boolean todasAsVendas)
    {
        IEnumerable<ClienteBanco> clientes;
        if (todasAsVendas)
            clientes = _virtualDatabase.TodosClientes;
        else
            clientes = _virtualDatabase.ClientesForaPeriodo;

        IEnumerable<Venda> vendas;
        if (todasAsVendas)
            vendas = _virtualDatabase.TodasVendas;
        else
            vendas = _virtualDatabase.VendasForaPeriodo;

        var agrupamento = clientes.Join(
            vendas,
            cliente => cliente.ID,
            venda => venda.ClienteID,
            (cliente, venda) => new { cliente, venda });

        var consultaAgrupadaPorEntidade = agrupamento.Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                                                     .GroupBy(a => a.cliente, a => a.venda);

        return consultaAgrupadaPorEntidade.Select(g => new { Cliente = g.Key, Vendas = g.Select(x => x) })
                                          .ToDictionary(x => (Entidade)x.Cliente, x => x.Vendas);
    }

    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        var agrupamento = _virtualDatabase.TodosClientes.Join(
            vendas,
            cliente => cliente.ID,
            venda => venda.ClienteID,
            (cliente, venda) => new { cliente, venda });

        var consultaAgrupadaPorEntidade = agrupamento.GroupBy(a => a.cliente, a => a.venda);

        return consultaAgrupadaPorEntidade.Select(g => new { Cliente = g.Key, Vendas = g.Select(x => x) })
                                          .ToDictionary(x => (Entidade)x.Cliente, x => x.Vendas);
    }

    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
    {
        return GetVendasPorEntidade(false);
    }

    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(Boolean todasAsVendas)
    {
        IEnumerable<ClienteBanco> clientes;
        if (todasAsVendas)
            clientes = _virtualDatabase.TodosClientes;
        else
            clientes = _virtualDatabase.Clientes;

        IEnumerable<Venda> vendas;
        if (todasAsVendas)
            vendas = _virtualDatabase.TodasVendas;
        else
            vendas = _virtualDatabase.Vendas;

        var agrupamento = clientes.Join(
            vendas,
            cliente => cliente.ID,
            venda => venda.ClienteID,
            (cliente, venda) => new { cliente, venda });

        var consultaAgrupadaPorEntidade = agrupamento.GroupBy(a => a.cliente, a => a.venda);

        return consultaAgrupadaPorEntidade.Select(g => new { Cliente = g.Key, Vendas = g.Select(x => x) })
                                          .ToDictionary(x => (Entidade)x.Cliente, x => x.Vendas);
    }

    public Dictionary<Entidade, IEnumerable<ClienteBanco>> GetClientesPorEntidade()
    {
        return GetClientesPorEntidade(false);
    }

    /// <summary>
    /// Maps each customer to a one-element sequence holding itself, so every customer in the chosen
    /// collection appears, with or without sales; ToDictionary throws if the collection yields two
    /// equal customers.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<ClienteBanco>> GetClientesPorEntidade(Boolean todasAsVendas)
    {
        IEnumerable<ClienteBanco> clientes;
        if (todasAsVendas)
            clientes = _virtualDatabase.TodosClientes;
        else
            clientes = _virtualDatabase.Clientes;

        return clientes.ToDictionary(x => (Entidade)x, x => new[] { x }.AsEnumerable());
    }

    public Dictionary<Entidade, IEnumerable<ClienteBanco>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetClientesPorEntidade(dataInicial, dataFinal, false);
    }

    /// <summary>
    /// Collects the distinct ClienteID of sales in the inclusive range first, then keeps customers
    /// whose ID is in that array; e.g. sales for IDs 3, 3 and 8 keep customers 3 and 8, each mapped
    /// to itself.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<ClienteBanco>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, Boolean todasAsVendas)
    {
        IEnumerable<Venda> vendas;
        if (todasAsVendas)
            vendas = _virtualDatabase.TodasVendas;
        else
            vendas = _virtualDatabase.VendasForaPeriodo;

        IEnumerable<ClienteBanco> clientes;
        if (todasAsVendas)
            clientes = _virtualDatabase.TodosClientes;
        else
            clientes = _virtualDatabase.ClientesForaPeriodo;

        var clientesIDs = vendas.Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal)
                                .Select(x => x.ClienteID).Distinct().ToArray();

        return clientes.Where(x => clientesIDs.Contains(x.ID)).ToDictionary(x => (Entidade)x, x => new[] { x }.AsEnumerable());
    }

    /// <summary>
    /// Same selection from the given sales with no date filter, with customers taken from
    /// ClientesForaPeriodo.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<ClienteBanco>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        var clientesIDs = vendas.Select(x => x.ClienteID).Distinct().ToArray();
        return _virtualDatabase.ClientesForaPeriodo.Where(x => clientesIDs.Contains(x.ID))
                                                   .ToDictionary(x => (Entidade)x, x => new[] { x }.AsEnumerable());
    }

    public Dictionary<Entidade, Object> GetTotalPorEntidade(IElementoFiltro elemento)
    {
        return GetTotalPorEntidade(elemento, false);
    }

    /// <summary>
    /// Asks the other filter element for its sales per key, then counts distinct ClienteID inside
    /// each group; e.g. a key whose sales belong to customers 2, 2 and 5 maps to 2, boxed as
    /// Object. The keys are the other element's entities, not customers.
    /// </summary>
    public Dictionary<Entidade, Object> GetTotalPorEntidade(IElementoFiltro elemento, Boolean todasAsVendas)
    {
        return elemento.GetVendasPorEntidade(todasAsVendas)
                        .Select(x => new { Elemento = x.Key, Clientes = x.Value.Select(venda => venda.ClienteID).Distinct().Count() })
                        .ToDictionary(x => x.Elemento, x => (Object)x.Clientes);
    }

    public Dictionary<Entidade, Object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
    }

    /// <summary>
    /// Dated variant: the other element applies the range and the flag, and this method only counts
    /// distinct customers per key.
    /// </summary>
    public Dictionary<Entidade, Object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, Boolean todasAsVendas)
    {
        return elemento.GetVendasPorEntidade(dataInicial, dataFinal, todasAsVendas)
                        .Select(x => new { Elemento = x.Key, Clientes = x.Value.Select(venda => venda.ClienteID).Distinct().Count() })
                        .ToDictionary(x => x.Elemento, x => (Object)x.Clientes);
    }

    /// <summary>
    /// Variant over given sales; grouping is left to the other element, and counting works as in
    /// the undated form.
    /// </summary>
    public Dictionary<Entidade, Object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        return elemento.GetVendasPorEntidade(vendas, vendasProdutos)
                        .Select(x => new { Elemento = x.Key, Clientes = x.Value.Select(venda => venda.ClienteID).Distinct().Count() })
                        .ToDictionary(x => x.Elemento, x => (Object)x.Clientes);
    }

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
    {
        return GetQueryVendasProdutos(false);
    }

    /// <summary>
    /// Returns a deferred query, so the joins run again on each enumeration against whatever the
    /// chosen collections hold then; each pair is one sale item with its customer.
    /// </summary>
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(Boolean todasAsVendas)
    {
        IEnumerable<ClienteBanco> clientes;
        if (todasAsVendas)
            clientes = _virtualDatabase.TodosClientes;
        else
            clientes = _virtualDatabase.Clientes;

        IEnumerable<Venda> vendas;
        if (todasAsVendas)
            vendas = _virtualDatabase.TodasVendas;
        else
            vendas = _virtualDatabase.Vendas;

        var agrupamentoVendas = clientes.Join(
                vendas,
                cliente => cliente.ID,
                venda => venda.ClienteID,
                (cliente, venda) => new { cliente, venda });

        IEnumerable<VendaProduto> vendasProdutos;
        if (todasAsVendas)
            vendasProdutos = _virtualDatabase.TodasVendasProduto;
        else
            vendasProdutos = _virtualDatabase.VendasProduto;

        // Callers see the tuple elements as entidade and vendaProduto, the names in the return
        // type.
        return agrupamentoVendas.Join(
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => (cliente : (Entidade)a.cliente, vendaProduto));
    }

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetQueryVendasProdutos(dataInicial, dataFinal, false);
    }

    /// <summary>
    /// Two joins as in the undated form; the inclusive Emissao filter on the sale runs before
    /// projecting to pairs, and the result is also deferred.
    /// </summary>
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, Boolean todasAsVendas)
    {
        IEnumerable<ClienteBanco> clientes;
        if (todasAsVendas)
            clientes = _virtualDatabase.TodosClientes;
        else
            clientes = _virtualDatabase.ClientesForaPeriodo;

        IEnumerable<Venda> vendas;
        if (todasAsVendas)
            vendas = _virtualDatabase.TodasVendas;
        else
            vendas = _virtualDatabase.VendasForaPeriodo;

        var agrupamentoVendas = clientes.Join(
                vendas,
                cliente => cliente.ID,
                venda => venda.ClienteID,
                (cliente, venda) => new { cliente, venda });

        IEnumerable<VendaProduto> vendasProdutos;
        if (todasAsVendas)
            vendasProdutos = _virtualDatabase.TodasVendasProduto;
        else
            vendasProdutos = _virtualDatabase.VendasProdutoForaPeriodo;

        return agrupamentoVendas.Join(
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a, vendaProduto }).Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
                    .Select(a => (cliente : (Entidade)a.a.cliente, vendaProduto: a.vendaProduto));
    }

    /// <summary>
    /// Given sales are matched against ClientesForaPeriodo, with no date filter.
    /// </summary>
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        var agrupamentoVendas = _virtualDatabase.ClientesForaPeriodo.Join(
                vendas,
                cliente => cliente.ID,
                venda => venda.ClienteID,
                (cliente, venda) => new { cliente, venda });

        return agrupamentoVendas.Join(
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => (cliente : (Entidade)a.cliente, vendaProduto));
    }

    public IEnumerable<(Entidade entidade, ClienteBanco cliente)> GetQueryClientes()
    {
        return GetQueryClientes(false);
    }

    /// <summary>
    /// Pairs each customer with itself, with no sales check; the result is deferred.
    /// </summary>
    public IEnumerable<(Entidade entidade, ClienteBanco cliente)> GetQueryClientes(Boolean todasAsVendas)
    {
        IEnumerable<ClienteBanco> clientes;
        if (todasAsVendas)
            clientes = _virtualDatabase.TodosClientes;
        else
            clientes = _virtualDatabase.Clientes;

        return clientes.Select(cliente => (cliente : (Entidade)cliente, cliente));
    }

    public IEnumerable<(Entidade entidade, ClienteBanco cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetQueryClientes(dataInicial, dataFinal, false);
    }

    /// <summary>
    /// Builds the distinct ID array of sales in the inclusive range, then joins customers to it, so
    /// a customer appears once unless its ID occurs more than once in the collection.
    /// </summary>
    public IEnumerable<(Entidade entidade, ClienteBanco cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, Boolean todasAsVendas)
    {
        IEnumerable<Venda> vendas;
        if (todasAsVendas)
            vendas = _virtualDatabase.TodasVendas;
        else
            vendas = _virtualDatabase.VendasForaPeriodo;

        var clientesIDs = vendas.Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal)
                                .Select(x => x.ClienteID).Distinct().ToArray();

        IEnumerable<ClienteBanco> clientes;
        if (todasAsVendas)
            clientes = _virtualDatabase.TodosClientes;
        else
            clientes = _virtualDatabase.ClientesForaPeriodo;

        return clientes.Join(
                clientesIDs,
                cliente => cliente.ID,
                clienteID => clienteID,
                (cliente, clienteID) => (cliente : (Entidade)cliente, cliente));
    }

    /// <summary>
    /// Same join with IDs from the given sales and customers from ClientesForaPeriodo.
    /// </summary>
    public IEnumerable<(Entidade entidade, ClienteBanco cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        var clientesIDs = vendas.Select(x => x.ClienteID).Distinct().ToArray();

        return _virtualDatabase.ClientesForaPeriodo.Join(
                clientesIDs,
                cliente => cliente.ID,
                clienteID => clienteID,
                (cliente, clienteID) => (cliente : (Entidade)cliente, cliente));
    }

    /// <summary>
    /// Groups Vendas by the period getPeriodo gives for each Emissao and counts distinct ClienteID
    /// per period; e.g. if getPeriodo returns months and January has sales for customers 1, 2 and
    /// 1, January maps to 2. Periods without sales get no entry.
    /// </summary>
    public Dictionary<Cyreren.Helpers.Datas.Periodo, Object> GetTotalPorPeriodo(Func<DateOnly, Cyreren.Helpers.Datas.Periodo> getPeriodo)
    {
        var consultaAgrupadaPorEntidade = _virtualDatabase.Vendas.GroupBy(venda => getPeriodo(venda.Emissao), venda => venda.ClienteID);
        return consultaAgrupadaPorEntidade.Select(g => new { Periodo = g.Key, Clientes = g.Distinct().Count() })
                                          .ToDictionary(x => x.Periodo, x => (Object)x.Clientes);
    }

    /// <summary>
    /// Filters VendasForaPeriodo to the inclusive range before grouping, so only periods holding
    /// sales in range appear.
    /// </summary>
    public Dictionary<Cyreren.Helpers.Datas.Periodo, Object> GetTotalPorPeriodo(Func<DateOnly, Cyreren.Helpers.Datas.Periodo> getPeriodo, DateOnly dataInicial, DateOnly dataFinal)
    {
        return _virtualDatabase.VendasForaPeriodo.Where(venda => venda.Emissao >= dataInicial && venda.Emissao <= dataFinal)
            .GroupBy(venda => getPeriodo(venda.Emissao), venda => venda.ClienteID)
            .Select(g => new { Periodo = g.Key, Clientes = g.Distinct().Count() })
            .ToDictionary(x => x.Periodo, x => (Object)x.Clientes);
    }

    /// <summary>
    /// Same per-period distinct count over the given sales list.
    /// </summary>
    public Dictionary<Cyreren.Helpers.Datas.Periodo, Object> GetTotalPorPeriodo(Func<DateOnly, Cyreren.Helpers.Datas.Periodo> getPeriodo, List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        var consultaAgrupadaPorEntidade = vendas.GroupBy(venda => getPeriodo(venda.Emissao), venda => venda.ClienteID);
        return consultaAgrupadaPorEntidade.Select(g => new { Periodo = g.Key, Clientes = g.Distinct().Count() })
                                          .ToDictionary(x => x.Periodo, x => (Object)x.Clientes);
    }

    /// <summary>
    /// Only a total of exactly 1 takes the singular name; e.g. 3 prints as "3" followed by the
    /// plural name, which is lowercased under the current culture.
    /// </summary>
    public String GetAjudaTotal(double total)
    {
        var nomeEntidade = total == 1 ? NomeSingular : NomePlural;
        return $"Houve vendas para {FormatoTotal(total)} {nomeEntidade.ToLower()} no período.";
    }

    /// <summary>
    /// Compares the unformatted value with 1, so 1.004 takes the plural name even though it prints
    /// as "1.00" under en-US; the period name is inserted as given.
    /// </summary>
    public String GetAjudaMediaPorPeriodo(double total, String nomePeriodo)
    {
        var nomeEntidade = total == 1 ? NomeSingular : NomePlural;
        return $"Há vendas para {FormatoMedia(total)} {nomeEntidade.ToLower()} por {nomePeriodo}, em média.";
    }

    public String GetAjudaMediaPorCliente(double total)
    {
        return "";
    }
    #endregion

}
