using ValraRen.Views.Controls.PopupSelecao;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Media;
using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls;
using Cyreren.Helpers.Datas;
using Cyreren.Services.Model;
using TipoOperacaoDataModel = ValraRen.VirtualDatabase.DataModel.TipoOperacao;

namespace ValraRen.Model.Elemento;

/// <summary>
/// Acts both as a displayable element and as a filter element, so other elements can call
/// GetTotalPorEntidade with it and it can be handed to theirs.
/// </summary>
public class TipoOperacao : IElemento, IElementoFiltro
{
    /// <summary>
    /// Source of every collection read here; it is never replaced after construction, so every
    /// query sees whatever that Database currently holds.
    /// </summary>
    private readonly Database _virtualDatabase;

    /// <summary>
    /// The Database is stored as given; nothing is read from it until a property or query is used.
    /// </summary>
    public TipoOperacao(Database virtualDatabase)
    {
        _virtualDatabase = virtualDatabase;
    }

    /// <summary>
    /// The text comes from the Database's description for TipoBanco. TipoBanco is a constant
    /// non-null value in this class, so the lookup always runs with eTipo.TipoOperacao.
    /// </summary>
    public string NomeSingular
    {
        get
        {
            if (TipoBanco != null) return _virtualDatabase.DescricaoTipoSingular(TipoBanco.Value);
            return "";
        }
    }

    public string NomePlural
    {
        get
        {
            if (TipoBanco != null) return _virtualDatabase.DescricaoTipoPlural(TipoBanco.Value);
            return "";
        }
    }

    /// <summary>
    /// Looked up on every read through Application.Current. This needs a running WPF application,
    /// and FindResource throws if the key is absent; the cast throws if the resource is not an
    /// ImageSource.
    /// </summary>
    public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeTipoOperacao");

    /// <summary>
    /// Same lookup rules as Icone, but the resource must be a SolidColorBrush.
    /// </summary>
    public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeTipoOperacao");

    public bool PermiteHistorico => false;
    public bool PermiteFiltroDados => true;
    /// <summary>
    /// Drives NomeSingular and NomePlural; changing it changes which Database descriptions are
    /// shown.
    /// </summary>
    public eTipo? TipoBanco => eTipo.TipoOperacao;
    
    public eTipoSelecao TipoElemento => eTipoSelecao.TipoOperacao;

    /// <summary>
    /// Uses the current culture with no decimals and rounds, so 1234.5 is shown as "1,235" under
    /// en-US and "1.235" under pt-BR.
    /// </summary>
    public Func<double, string> FormatoTotal { get; } = valor => $"{valor:N0}";
    /// <summary>
    /// Two decimals in the current culture, so 2.345 becomes "2.35" under en-US;
    /// GetAjudaMediaPorPeriodo and GetAjudaMediaPorCliente use it.
    /// </summary>
    public Func<double, string> FormatoMedia { get; } = valor => $"{valor:N2}";


    /// <summary>
    /// Matches the totals built below, which are int counts boxed in object.
    /// </summary>
    public Type Type => typeof(int);

    public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;
    public eCategoriaElemento CategoriaElemento => eCategoriaElemento.CaracteristicaDePedido;
    /// <summary>
    /// Access to this element follows the Database's PossuiDevolucoes flag, not any setting of this
    /// class.
    /// </summary>
    public bool PossuiAcesso => _virtualDatabase.PossuiDevolucoes;
    public bool RankingInvertido => false;

    public string Descricao => "Informação atrelada ao pedido";
    /// <summary>
    /// The short label is the full plural name, so it is empty whenever NomePlural is.
    /// </summary>
    public string Sigla => NomePlural;

    public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
    {
        if (!todasAsVendas)
            return _virtualDatabase.TiposOperacoes;

        return _virtualDatabase.TodosTiposOperacoes;
    }

    #region Total

    /// <summary>
    /// Counts the TiposOperacoes collection itself, not the operation types used by sales, so the
    /// result does not depend on any date or sale.
    /// </summary>
    public double GetTotal() => _virtualDatabase.TiposOperacoes.Count();

    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal) => GetTotal(dataInicial, dataFinal, false);

    /// <summary>
    /// Counts distinct TipoOperacaoID values among sales dated within the inclusive range
    /// [dataInicial, dataFinal].
    /// </summary>
    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        IEnumerable<Venda> vendas;

        if (!todasAsVendas)
            vendas = _virtualDatabase.VendasForaPeriodo;
        else
            vendas = _virtualDatabase.TodasVendas;

        // Example: in-range sales with TipoOperacaoID 1, 1 and 2 give 2. If dataInicial is after
        // dataFinal, no sale passes and the result is 0.
        return vendas
            .Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal)
            .Select(x => x.TipoOperacaoID)
            .Distinct()
            .Count();
    }

    /// <summary>
    /// Counts distinct TipoOperacaoID values over the given sales list with no date filter; the
    /// count is taken from the vendas list alone.
    /// </summary>
    public double GetTotal(
        List<Venda> vendas,
        List<VendaProduto> vendasProdutos) =>
        vendas
            .Select(x => x.TipoOperacaoID)
            .Distinct()
            .Count();

    #endregion

    #region VendasProdutos

    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade() =>
        GetVendasProdutosPorEntidade(false);

    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
    {
        IEnumerable<TipoOperacaoDataModel> tiposOperacoes;

        if (!todasAsVendas)
            tiposOperacoes = _virtualDatabase.TiposOperacoes;
        else
            tiposOperacoes = _virtualDatabase.TodosTiposOperacoes;

        IEnumerable<Venda> vendas;

        if (!todasAsVendas)
            vendas = _virtualDatabase.Vendas;
        else
            vendas = _virtualDatabase.TodasVendas;

        // Inner join: a sale whose TipoOperacaoID matches no type in the chosen set is dropped
        // here, along with its products.
        var join = tiposOperacoes
            .Join(
                vendas,
                TipoOperacao => TipoOperacao.ID,
                venda => venda.TipoOperacaoID,
                (TipoOperacao, venda) => new { TipoOperacao, venda }
            );

        IEnumerable<VendaProduto> vendasProdutos;

        if (!todasAsVendas)
            vendasProdutos = _virtualDatabase.VendasProduto;
        else
            vendasProdutos = _virtualDatabase.TodasVendasProduto;

        // Second inner join from each sale to its product rows, then grouping by the data-model
        // object itself, so grouping uses that type's equality. ToDictionary cannot hit duplicate
        // keys because GroupBy already yields one group per key.
        var query = join
            .Join(
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a, vendaProduto }
            )
            .GroupBy(
                a => a.a.TipoOperacao,
                a => a.vendaProduto
            )
            .Select(g => new
            {
                TipoOperacao = g.Key,
                VendasProdutos = g.Select(x => x)
            })
            .ToDictionary(
                x => (Entidade)x.TipoOperacao,
                x => x.VendasProdutos
            );

        return query;
    }

    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial,
        DateOnly dataFinal) => GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);

    /// <summary>
    /// Date-bounded variant. The date filter is applied after both joins, to the sale's Emissao,
    /// with both ends inclusive.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial,
        DateOnly dataFinal, bool todasAsVendas)
    {
        IEnumerable<TipoOperacaoDataModel> tiposOperacoes;

        // Without todasAsVendas, the ForaPeriodo sets are read here rather than the default sets
        // used by the bool overload.
        if (!todasAsVendas)
            tiposOperacoes = _virtualDatabase.TiposOperacoesForaPeriodo;
        else
            tiposOperacoes = _virtualDatabase.TodosTiposOperacoes;

        IEnumerable<Venda> vendas;

        if (!todasAsVendas)
            vendas = _virtualDatabase.VendasForaPeriodo;
        else
            vendas = _virtualDatabase.TodasVendas;

        var join = tiposOperacoes
            .Join(
                vendas,
                TipoOperacao => TipoOperacao.ID,
                venda => venda.TipoOperacaoID,
                (TipoOperacao, venda) => new { TipoOperacao, venda }
            );

        IEnumerable<VendaProduto> vendasProdutos;

        if (!todasAsVendas)
            vendasProdutos = _virtualDatabase.VendasProdutoForaPeriodo;
        else
            vendasProdutos = _virtualDatabase.TodasVendasProduto;

        // Filtering after the joins means a type keeps its entry only if at least one of its sale
        // products belongs to an in-range sale; types without one are absent, not mapped to an
        // empty sequence.
        var query = join
            .Join(
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a, vendaProduto }
            )
            .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
            .GroupBy(
                a => a.a.TipoOperacao,
                a => a.vendaProduto
            )
            .Select(g => new
            {
                TipoOperacao = g.Key,
                VendasProdutos = g.Select(x => x)
            })
            .ToDictionary(
                x => (Entidade)x.TipoOperacao,
                x => x.VendasProdutos
            );

        return query;
    }

    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas,
        IEnumerable<VendaProduto> vendasProdutos)
    {
        var join = _virtualDatabase.TodosTiposOperacoes
            .Join(
                vendas,
                TipoOperacao => TipoOperacao.ID,
                venda => venda.TipoOperacaoID,
                (TipoOperacao, venda) => new { TipoOperacao, venda }
            );

        var query = join
            .Join(
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a, vendaProduto }
            )
            .GroupBy(
                a => a.a.TipoOperacao,
                a => a.vendaProduto
            )
            .Select(g => new
            {
                TipoOperacao = g.Key,
                VendasProdutos = g.Select(x => x)
            })
            .ToDictionary(
                x => (Entidade)x.TipoOperacao,
                x => x.VendasProdutos
            );

        return query;
    }

    #endregion

    #region VendasCompletas

    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade() =>
        GetVendasPorEntidade(false);

    /// <summary>
    /// Groups sales by operation type. The sale sets are chosen by the flag as in the other bool
    /// overloads, and types with no sale are absent from the dictionary.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
    {
        IEnumerable<TipoOperacaoDataModel> tiposOperacoes;

        if (!todasAsVendas)
            tiposOperacoes = _virtualDatabase.TiposOperacoes;
        else
            tiposOperacoes = _virtualDatabase.TodosTiposOperacoes;

        IEnumerable<Venda> vendas;

        if (!todasAsVendas)
            vendas = _virtualDatabase.Vendas;
        else
            vendas = _virtualDatabase.TodasVendas;

        // Each sale lands in exactly one group because it carries a single TipoOperacaoID.
        // Example: sales A and B of type 1 and C of type 2 give {1: [A, B], 2: [C]}.
        var query = tiposOperacoes
            .Join(
                vendas,
                TipoOperacao => TipoOperacao.ID,
                venda => venda.TipoOperacaoID,
                (TipoOperacao, venda) => new { TipoOperacao, venda }
            )
            .GroupBy(
                a => a.TipoOperacao,
                a => a.venda
            )
            .Select(g => new
            {
                TipoOperacao = g.Key,
                Vendas = g.Select(x => x)
            })
            .ToDictionary(
                x => (Entidade)x.TipoOperacao,
                x => x.Vendas
            );

        return query;
    }

    /// <summary>
    /// Both the operation type table and the sales table come from options, so which rows are used
    /// depends entirely on ConsultaBancoOptions and not on any flag here.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
    {
        var vendas = options.GetTabelaVendas(_virtualDatabase);

        var query = options.GetTabela<TipoOperacaoDataModel>(_virtualDatabase)
            .Join(
                vendas,
                TipoOperacao => TipoOperacao.ID,
                venda => venda.TipoOperacaoID,
                (TipoOperacao, venda) => new { TipoOperacao, venda }
            )
            .GroupBy(
                a => a.TipoOperacao,
                a => a.venda
            )
            .Select(g => new
            {
                TipoOperacao = g.Key,
                Vendas = g.Select(x => x)
            })
            .ToDictionary(
                x => (Entidade)x.TipoOperacao,
                x => x.Vendas
            );

        return query;
    }

    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal) =>
        GetVendasPorEntidade(dataInicial, dataFinal, false);

    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal,
        bool todasAsVendas)
    {
        IEnumerable<TipoOperacaoDataModel> tiposOperacoes;

        if (!todasAsVendas)
            tiposOperacoes = _virtualDatabase.TiposOperacoesForaPeriodo;
        else
            tiposOperacoes = _virtualDatabase.TodosTiposOperacoes;

        IEnumerable<Venda> vendas;

        if (!todasAsVendas)
            vendas = _virtualDatabase.VendasForaPeriodo;
        else
            vendas = _virtualDatabase.TodasVendas;

        // A type whose sales all fall outside the range drops out of the dictionary entirely.
        var query = tiposOperacoes
            .Join(
                vendas,
                TipoOperacao => TipoOperacao.ID,
                venda => venda.TipoOperacaoID,
                (TipoOperacao, venda) => new { TipoOperacao, venda }
            )
            .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
            .GroupBy(
                a => a.TipoOperacao,
                a => a.venda
            )
            .Select(g => new
            {
                TipoOperacao = g.Key,
                Vendas = g.Select(x => x)
            })
            .ToDictionary(
                x => (Entidade)x.TipoOperacao,
                x => x.Vendas
            );

        return query;
    }

    public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas,
        IEnumerable<VendaProduto> vendasProdutos)
    {
        var query = _virtualDatabase.TodosTiposOperacoes
            .Join(
                vendas,
                TipoOperacao => TipoOperacao.ID,
                venda => venda.TipoOperacaoID,
                (TipoOperacao, venda) => new { TipoOperacao, venda }
            )
            .GroupBy(
                a => a.TipoOperacao,
                a => a.venda
            )
            .Select(g => new
            {
                TipoOperacao = g.Key,
                Vendas = g.Select(x => x)
            })
            .ToDictionary(
                x => (Entidade)x.TipoOperacao,
                x => x.Vendas
            );

        return query;
    }

    #endregion

    #region VendasClientes

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade() =>
        GetClientesPorEntidade(false);

    /// <summary>
    /// Maps each operation type to the clients of its sales. The list holds one entry per sale, so
    /// a client with three sales of one type appears three times in that type's list.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
    {
        IEnumerable<TipoOperacaoDataModel> tiposOperacoes;

        if (!todasAsVendas)
            tiposOperacoes = _virtualDatabase.TiposOperacoes;
        else
            tiposOperacoes = _virtualDatabase.TodosTiposOperacoes;

        IEnumerable<Venda> vendas;

        if (!todasAsVendas)
            vendas = _virtualDatabase.Vendas;
        else
            vendas = _virtualDatabase.TodasVendas;

        var join = tiposOperacoes
            .Join(
                vendas,
                TipoOperacao => TipoOperacao.ID,
                venda => venda.TipoOperacaoID,
                (TipoOperacao, venda) => new { TipoOperacao, venda }
            );

        IEnumerable<VirtualDatabase.DataModel.Cliente> clientes;

        if (!todasAsVendas)
            clientes = _virtualDatabase.Clientes;
        else
            clientes = _virtualDatabase.TodosClientes;

        // Inner join on Venda.ClienteID: a sale whose client is not in the chosen client set is
        // dropped, and so is its contribution to the type.
        var query = join
            .Join(
                clientes,
                a => a.venda.ClienteID,
                cliente => cliente.ID,
                (a, cliente) => new { a, cliente }
            )
            .GroupBy(
                a => a.a.TipoOperacao,
                a => a.cliente
            )
            .Select(g => new
            {
                TipoOperacao = g.Key,
                Clientes = g.Select(x => x)
            })
            .ToDictionary(
                x => (Entidade)x.TipoOperacao,
                x => x.Clientes
            );

        return query;
    }

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal) =>
        GetClientesPorEntidade(dataInicial, dataFinal, false);

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal,
        bool todasAsVendas)
    {
        IEnumerable<TipoOperacaoDataModel> tiposOperacoes;

        if (!todasAsVendas)
            tiposOperacoes = _virtualDatabase.TiposOperacoesForaPeriodo;
        else
            tiposOperacoes = _virtualDatabase.TodosTiposOperacoes;

        IEnumerable<Venda> vendas;

        if (!todasAsVendas)
            vendas = _virtualDatabase.VendasForaPeriodo;
        else
            vendas = _virtualDatabase.TodasVendas;

        var join = tiposOperacoes
            .Join(
                vendas,
                TipoOperacao => TipoOperacao.ID,
                venda => venda.TipoOperacaoID,
                (TipoOperacao, venda) => new { TipoOperacao, venda }
            );

        IEnumerable<VirtualDatabase.DataModel.Cliente> clientes;

        if (!todasAsVendas)
            clientes = _virtualDatabase.ClientesForaPeriodo;
        else
            clientes = _virtualDatabase.TodosClientes;

        var query = join
            .Join(
                clientes,
                a => a.venda.ClienteID,
                cliente => cliente.ID,
                (a, cliente) => new { a, cliente }
            )
            .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
            .GroupBy(
                a => a.a.TipoOperacao,
                a => a.cliente
            )
            .Select(g => new
            {
                TipoOperacao = g.Key,
                Clientes = g.Select(x => x)
            })
            .ToDictionary(
                x => (Entidade)x.TipoOperacao,
                x => x.Clientes
            );

        return query;
    }

    /// <summary>
    /// Always reads TiposOperacoesForaPeriodo and ClientesForaPeriodo against the caller's sales,
    /// so a sale only counts if both its type and its client are in those sets.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas,
        IEnumerable<VendaProduto> vendasProdutos)
    {
        var query = _virtualDatabase.TiposOperacoesForaPeriodo
            .Join(
                vendas,
                TipoOperacao => TipoOperacao.ID,
                venda => venda.TipoOperacaoID,
                (TipoOperacao, venda) => new { TipoOperacao, venda }
            )
            .Join(
                _virtualDatabase.ClientesForaPeriodo,
                a => a.venda.ClienteID,
                cliente => cliente.ID,
                (a, cliente) => new { a, cliente }
            )
            .GroupBy(
                a => a.a.TipoOperacao,
                a => a.cliente
            )
            .Select(g => new
            {
                TipoOperacao = g.Key,
                Clientes = g.Select(x => x)
            })
            .ToDictionary(
                x => (Entidade)x.TipoOperacao,
                x => x.Clientes
            );

        return query;
    }

    #endregion

    #region Acesso

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento) =>
        GetTotalPorEntidade(elemento, false);

    /// <summary>
    /// Takes another element's sales grouped by its own entities and counts, per entity, the
    /// distinct operation types among them. Example: a client whose sales have types 1, 1 and 3
    /// maps to 2.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
    {
        // The per-entity count is boxed as object to fit the shared dictionary shape; the boxed
        // value is always an int, matching Type.
        var query = elemento.GetVendasPorEntidade(todasAsVendas)
            .Select(x => new
            {
                x.Key,
                TiposOperacoes = x.Value
                    .Select(venda => venda.TipoOperacaoID)
                    .Distinct().Count()
            })
            .ToDictionary(
                x => x.Key,
                x => (object)x.TiposOperacoes
            );

        return query;
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial,
        DateOnly dataFinal) =>
        GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);

    /// <summary>
    /// Same counting over the other element's date-bounded grouping; the range and flag are passed
    /// straight through, so that element decides which sets and filter apply.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial,
        DateOnly dataFinal,
        bool todasAsVendas)
    {
        var query = elemento.GetVendasPorEntidade(dataInicial, dataFinal, todasAsVendas)
            .Select(x => new
            {
                x.Key,
                TiposOperacoes = x.Value
                    .Select(venda => venda.TipoOperacaoID)
                    .Distinct().Count()
            })
            .ToDictionary(
                x => x.Key,
                x => (object)x.TiposOperacoes
            );

        return query;
    }

    /// <summary>
    /// Same counting over the other element's grouping of the caller-supplied sales.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<Venda> vendas,
        IEnumerable<VendaProduto> vendasProdutos)
    {
        var query = elemento.GetVendasPorEntidade(vendas, vendasProdutos)
            .Select(x => new
            {
                x.Key,
                TiposOperacoes = x.Value
                    .Select(venda => venda.TipoOperacaoID)
                    .Distinct().Count()
            })
            .ToDictionary(
                x => x.Key,
                x => (object)x.TiposOperacoes
            );

        return query;
    }

    #endregion

    #region QueryVendasProdutos

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos() =>
        GetQueryVendasProdutos(false);

    /// <summary>
    /// Returns one (entity, sale product) pair per matching row, without grouping. The sequence is
    /// lazy, so every enumeration reruns both joins against the Database as it is at that moment.
    /// </summary>
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(bool todasAsVendas)
    {
        IEnumerable<TipoOperacaoDataModel> tiposOperacoes;

        if (!todasAsVendas)
            tiposOperacoes = _virtualDatabase.TiposOperacoes;
        else
            tiposOperacoes = _virtualDatabase.TodosTiposOperacoes;

        IEnumerable<Venda> vendas;

        if (!todasAsVendas)
            vendas = _virtualDatabase.Vendas;
        else
            vendas = _virtualDatabase.TodasVendas;

        var join = tiposOperacoes
            .Join(
                vendas,
                TipoOperacao => TipoOperacao.ID,
                venda => venda.TipoOperacaoID,
                (TipoOperacao, venda) => new { TipoOperacao, venda }
            );

        IEnumerable<VendaProduto> vendasProdutos;

        if (!todasAsVendas)
            vendasProdutos = _virtualDatabase.VendasProduto;
        else
            vendasProdutos = _virtualDatabase.TodasVendasProduto;

        // The two Select steps build the named tuple the signature declares; the pairs keep the
        // join order, which follows the chosen type set and then the sales.
        var query = join
            .Join(
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a, vendaProduto }
            )
            .Select(a => new
            {
                entidade = (Entidade)a.a.TipoOperacao,
                vendaProduto = a.vendaProduto
            })
            .Select(a => (a.entidade, a.vendaProduto));

        return query;
    }

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial,
        DateOnly dataFinal) =>
        GetQueryVendasProdutos(dataInicial, dataFinal, false);

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial,
        DateOnly dataFinal, bool todasAsVendas)
    {
        IEnumerable<TipoOperacaoDataModel> tiposOperacoes;

        if (!todasAsVendas)
            tiposOperacoes = _virtualDatabase.TiposOperacoesForaPeriodo;
        else
            tiposOperacoes = _virtualDatabase.TodosTiposOperacoes;

        IEnumerable<Venda> vendas;

        if (!todasAsVendas)
            vendas = _virtualDatabase.VendasForaPeriodo;
        else
            vendas = _virtualDatabase.TodasVendas;

        var join = tiposOperacoes
            .Join(
                vendas,
                TipoOperacao => TipoOperacao.ID,
                venda => venda.TipoOperacaoID,
                (TipoOperacao, venda) => new { TipoOperacao, venda }
            );

        IEnumerable<VendaProduto> vendasProdutos;

        if (!todasAsVendas)
            vendasProdutos = _virtualDatabase.VendasProdutoForaPeriodo;
        else
            vendasProdutos = _virtualDatabase.TodasVendasProduto;

        var query = join
            .Join(
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a, vendaProduto }
            )
            .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
            .Select(a => new
            {
                entidade = (Entidade)a.a.TipoOperacao,
                vendaProduto = a.vendaProduto
            })
            .Select(a => (a.entidade, a.vendaProduto));

        return query;
    }

    /// <summary>
    /// Pairs caller-supplied sales and products with types from TiposOperacoesForaPeriodo; sales
    /// whose type is not in that set contribute no pairs.
    /// </summary>
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas,
        IEnumerable<VendaProduto> vendasProdutos)
    {
        var join = _virtualDatabase.TiposOperacoesForaPeriodo
            .Join(
                vendas,
                TipoOperacao => TipoOperacao.ID,
                venda => venda.TipoOperacaoID,
                (TipoOperacao, venda) => new { TipoOperacao, venda }
            );

        var query = join
            .Join(
                vendasProdutos,
                a => a.venda.ID,
                vendaProduto => vendaProduto.VendaID,
                (a, vendaProduto) => new { a, vendaProduto }
            )
            .Select(a => new
            {
                entidade = (Entidade)a.a.TipoOperacao,
                vendaProduto = a.vendaProduto
            })
            .Select(a => (a.entidade, a.vendaProduto));

        return query;
    }

    #endregion

    #region QueryClientes

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes() =>
        GetQueryClientes(false);

    /// <summary>
    /// Yields each (entity, client) pair once, however many sales link them, because of the
    /// grouping below. The result is lazy.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
    {
        IEnumerable<TipoOperacaoDataModel> tiposOperacoes;

        if (!todasAsVendas)
            tiposOperacoes = _virtualDatabase.TiposOperacoes;
        else
            tiposOperacoes = _virtualDatabase.TodosTiposOperacoes;

        IEnumerable<Venda> vendas;

        if (!todasAsVendas)
            vendas = _virtualDatabase.Vendas;
        else
            vendas = _virtualDatabase.TodasVendas;

        var join = tiposOperacoes
            .Join(
                vendas,
                TipoOperacao => TipoOperacao.ID,
                venda => venda.TipoOperacaoID,
                (TipoOperacao, venda) => new { TipoOperacao, venda }
            );

        IEnumerable<VirtualDatabase.DataModel.Cliente> clientes;

        if (!todasAsVendas)
            clientes = _virtualDatabase.Clientes;
        else
            clientes = _virtualDatabase.TodosClientes;

        // Grouping on an anonymous {entidade, cliente} key compares both members with their own
        // Equals, so repeated sales by one client under one type collapse into a single pair.
        var query = join
            .Join(
                clientes,
                a => a.venda.ClienteID,
                cliente => cliente.ID,
                (a, cliente) => new { a, cliente }
            )
            .Select(a => new
            {
                entidade = (Entidade)a.a.TipoOperacao,
                cliente = a.cliente
            })
            .GroupBy(
                a => new { a.entidade, a.cliente },
                a => a.cliente
            )
            .Select(g => new
            {
                entidade = g.Key.entidade,
                cliente = g.Key.cliente
            })
            .Select(a => (a.entidade, a.cliente));

        return query;
    }

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial,
        DateOnly dataFinal) =>
        GetQueryClientes(dataInicial, dataFinal, false);

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial,
        DateOnly dataFinal, bool todasAsVendas)
    {
        IEnumerable<TipoOperacaoDataModel> tiposOperacoes;

        if (!todasAsVendas)
            tiposOperacoes = _virtualDatabase.TiposOperacoesForaPeriodo;
        else
            tiposOperacoes = _virtualDatabase.TodosTiposOperacoes;

        IEnumerable<Venda> vendas;

        if (!todasAsVendas)
            vendas = _virtualDatabase.VendasForaPeriodo;
        else
            vendas = _virtualDatabase.TodasVendas;

        var join = tiposOperacoes
            .Join(
                vendas,
                TipoOperacao => TipoOperacao.ID,
                venda => venda.TipoOperacaoID,
                (TipoOperacao, venda) => new { TipoOperacao, venda }
            );

        IEnumerable<VirtualDatabase.DataModel.Cliente> clientes;

        if (!todasAsVendas)
            clientes = _virtualDatabase.ClientesForaPeriodo;
        else
            clientes = _virtualDatabase.TodosClientes;

        // The Emissao filter follows the client join, so a sale must have both a known client and
        // an in-range date to produce a pair.
        var query = join
            .Join(
                clientes,
                a => a.venda.ClienteID,
                cliente => cliente.ID,
                (a, cliente) => new { a, cliente }
            )
            .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
            .Select(a => new
            {
                entidade = (Entidade)a.a.TipoOperacao,
                cliente = a.cliente
            })
            .Select(a => (a.entidade, a.cliente));

        return query;
    }

    /// <summary>
    /// Caller-supplied sales matched to TiposOperacoesForaPeriodo and ClientesForaPeriodo; there is
    /// no grouping, so one pair per matching sale, and vendasProdutos is not read.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas,
        IEnumerable<VendaProduto> vendasProdutos)
    {
        var query = _virtualDatabase.TiposOperacoesForaPeriodo
            .Join(
                vendas,
                TipoOperacao => TipoOperacao.ID,
                venda => venda.TipoOperacaoID,
                (TipoOperacao, venda) => new { TipoOperacao, venda }
            )
            .Join(
                _virtualDatabase.ClientesForaPeriodo,
                a => a.venda.ClienteID,
                cliente => cliente.ID,
                (a, cliente) => new { a, cliente }
            );

        return query
            .Select(a => new
            {
                entidade = (Entidade)a.a.TipoOperacao,
                cliente = a.cliente
            })
            .Select(a => (a.entidade, a.cliente));
    }

    #endregion

    #region Total Por Periodo

    /// <summary>
    /// getPeriodo maps each sale's Emissao to a Periodo, and sales are grouped by that value's
    /// equality. The result counts distinct operation types per period over the default Vendas set.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo)
    {
        // Example: with a month-based getPeriodo, January sales of types 1, 2 and 2 give January →
        // 2. Periods without sales have no entry, and getPeriodo is called once per sale.
        var query = _virtualDatabase.Vendas
            .GroupBy(
                venda => getPeriodo.Invoke(venda.Emissao),
                venda => venda.TipoOperacaoID
            )
            .Select(g => new { Periodo = g.Key, TiposOperacoes = g.Distinct().Count() })
            .ToDictionary(
                x => x.Periodo,
                x => (object)x.TiposOperacoes
            );

        return query;
    }

    /// <summary>
    /// Same per-period count over VendasForaPeriodo, limited first to sales with Emissao in the
    /// inclusive range, so only periods that contain in-range sales appear.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, DateOnly dataInicial,
        DateOnly dataFinal)
    {
        var query = _virtualDatabase.VendasForaPeriodo
            .Where(venda => venda.Emissao >= dataInicial && venda.Emissao <= dataFinal)
            .GroupBy(
                venda => getPeriodo.Invoke(venda.Emissao),
                venda => venda.TipoOperacaoID
            )
            .Select(g => new { Periodo = g.Key, TiposOperacoes = g.Distinct().Count() })
            .ToDictionary(
                x => x.Periodo,
                x => (object)x.TiposOperacoes
            );

        return query;
    }

    /// <summary>
    /// Per-period count over the caller's sales list; vendasProdutos is not read.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo, List<Venda> vendas,
        List<VendaProduto> vendasProdutos)
    {
        var query = vendas
            .GroupBy(
                venda => getPeriodo.Invoke(venda.Emissao),
                venda => venda.TipoOperacaoID
            )
            .Select(g => new { Periodo = g.Key, TiposOperacoes = g.Distinct().Count() })
            .ToDictionary(
                x => x.Periodo,
                x => (object)x.TiposOperacoes
            );

        return query;
    }

    #endregion

    /// <summary>
    /// Any total other than exactly 1 takes the plural, so 0 and 2 read as plural. Example: 3 gives
    /// "Há 3 " plus the lower-cased plural name and " com vendas no período.".
    /// </summary>
    public string GetAjudaTotal(double total) => $"Há {FormatoTotal(total)} {(total != 1 ? NomePlural : NomeSingular).ToLower()} com vendas no período.";

    /// <summary>
    /// The mean goes through FormatoMedia, so 1.5 shows as "1.50" or "1,50" by culture. A value
    /// like 1.004 compares unequal to 1 and takes the plural even though it displays as 1.00.
    /// </summary>
    public string GetAjudaMediaPorPeriodo(double total, string nomePeriodo) => $"Há vendas de {FormatoMedia(total)} {(total != 1 ? NomePlural : NomeSingular).ToLower()} por {nomePeriodo}, em média.";

    /// <summary>
    /// Builds the per-client average help text; the singular or plural choice follows the same
    /// exact comparison with 1 as the other help texts.
    /// </summary>
    public string GetAjudaMediaPorCliente(double total)
    {
        // The chosen name is lower-cased here before being placed in the sentence.
        var nomeElemento = (total != 1 ? NomePlural : NomeSingular).ToLower();
        var ajuda = $"Cada cliente compra, em média, de {FormatoMedia(total)} {nomeElemento.ToLower()}";

        return ajuda;
    }
}
