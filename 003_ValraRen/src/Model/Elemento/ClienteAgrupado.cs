using System.Windows;
using System.Windows.Media;
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.Views.Controls;
using Cyreren.Services.Model;
using ValraRen.Views.Controls.PopupSelecao;

namespace ValraRen.Model.Elemento;

/// <summary>
/// Nos elementos, a convenção é o seguinte:<br />
/// <b>nomeSingular</b> é a forma usual em que o elemento é tratado.<br />
/// Ex: Cliente<br />
/// <b>nomePlural</b> é a forma plural da forma usual.<br />
/// Ex: Clientes<br />
/// <b>type</b> é o código que identifica, para o usuário, os totais, custo, percentual custo e médias.<br />
/// int: Total de elementos.<br />
/// decimal: Preço (nos totalizadores é formatado como monetário).<br />
/// <b>rankingInvertido</b> indica se o ranking deste elemento deve ficar invertido.
/// Se TRUE, o totalizador classificado será o menor, ao invés do maior.
/// </summary>
public partial class ClienteAgrupado : IElemento, IElementoFiltro
{
    private readonly Database _virtualDatabase;
    
    public string NomeSingular => "Rede de clientes";
    public string NomePlural => "Redes de clientes";
    public ImageSource Icone => (ImageSource)Application.Current.FindResource("IconeClientesAgrupados");
    public SolidColorBrush Cor => (SolidColorBrush)Application.Current.FindResource("CorIconeClientesAgrupados");
    public bool PermiteHistorico => true;
    public bool PermiteFiltroDados => true;
    public eTipo? TipoBanco => eTipo.ClienteFilial;
    // Necessário para que a PopupSelecao carregue corretamente
    public eTipoSelecao TipoElemento => eTipoSelecao.ClienteFiliaisAgrupadas;
    /// <summary>
    /// Totals are whole counts of networks, so no decimals are shown.
    /// </summary>
    public Func<double, string> FormatoTotal => valor => $"{valor:N0}";
    /// <summary>
    /// An average of counts can be fractional, so it is shown with two decimals.
    /// </summary>
    public Func<double, string> FormatoMedia => valor => $"{valor:N2}";
    /// <summary>
    /// int marks the totals as element counts, not prices, so they are not formatted as currency.
    /// </summary>
    public Type Type => typeof(int);
    /// <summary>
    /// A larger count ranks higher.
    /// </summary>
    public bool RankingInvertido => false;
    public eEstiloTotalColuna EstiloTotalColuna => eEstiloTotalColuna.Numerico;
    public eCategoriaElemento CategoriaElemento => eCategoriaElemento.Cliente;
    /// <summary>
    /// Access follows the database flag, so the element is only offered when customer networks
    /// exist.
    /// </summary>
    public bool PossuiAcesso => _virtualDatabase.PossuiRedesDeClientes;
    
    // get property
    public string Descricao => "Clientes, considerando todas as filiais como um mesmo cliente";
    /// <summary>
    /// The short label reuses the plural name.
    /// </summary>
    public string Sigla => NomePlural;

    /// <summary>
    /// Construtor.
    /// </summary>
    /// <param name="virtualDatabase">Objeto <b>Database</b>.</param>
    public ClienteAgrupado(Database virtualDatabase)
    {
        _virtualDatabase = virtualDatabase;
    }

    /// <summary>
    /// Método que retorna uma lista de entidades filtrada por período.
    /// </summary>
    /// <returns>Lista de entidades.</returns>
    public IEnumerable<Entidade> GetEntidades(bool todasAsVendas)
    {
        // True returns the unfiltered client list. False returns the list restricted to the
        // current period.
        return todasAsVendas
            ? _virtualDatabase.TodosClientes
            : _virtualDatabase.Clientes;
    }

    /// <summary>
    /// Método que retorna o total da entidade em questão.
    /// </summary>
    /// <returns>Total.</returns>
    public double GetTotal()
    {
        // Counts networks, not branches. For example, three clients whose CnpjInicio values are A,
        // A and B give a total of 2.
        return _virtualDatabase
            .Clientes
            .Select(x => x.CnpjInicio)
            .Distinct()
            .Count();
    }

    /// <summary>
    /// Método que retorna o total da entidade em questão.
    /// </summary>
    /// <param name="dataInicial">Data inicial.</param>
    /// <param name="dataFinal">Data final.</param>
    /// <returns>Total.</returns>
    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal)
    {
        // Uses the out-of-period data, with the date filter applied afterwards.
        return GetTotal(dataInicial, dataFinal, false);
    }

    /// <summary>
    /// Método que retorna o total da entidade em questão.
    /// </summary>
    /// <param name="dataInicial">Data inicial.</param>
    /// <param name="dataFinal">Data final.</param>
    /// <param name="todasAsVendas">Se true runtime deve usar todas as vendas.</param>
    /// <returns>Total.</returns>
    public double GetTotal(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        // When todasAsVendas is false, the out-of-period collections are used and the date range
        // is then applied here, inclusive at both ends. A network with many sales in the range
        // still counts once. If dataInicial is after dataFinal, the result is 0.
        return (
                from cliente in todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo 
                join venda in todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo on cliente.ID equals venda.ClienteID
                select new
                {
                    // The whole client is carried forward because the grouping below needs its
                    // CnpjInicio.
                    cliente,
                    venda,
                }
            )
            .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
            .Select(a => a.cliente.CnpjInicio)
            .Distinct()
            .Count();
    }

    /// <summary>
    /// Método que retorna o total da entidade em questão.
    /// </summary>
    /// <param name="vendas">Lista de vendas.</param>
    /// <param name="vendasProdutos">Lista de produtos da venda.</param>
    /// <returns>Total.</returns>
    public double GetTotal(List<Venda> vendas, List<VendaProduto> vendasProdutos)
    {
        // Counts distinct networks among the given sales only. A sale whose ClienteID has no match
        // in ClientesForaPeriodo adds nothing. Several sales from branches of one network count
        // once.
        return vendas
            .Join(
                _virtualDatabase.ClientesForaPeriodo,
                venda => venda.ClienteID,
                cliente => cliente.ID,
                (venda, cliente) => cliente.CnpjInicio
            )
            .Distinct()
            .Count();
    }

    /// <summary>
    /// Método que retorna as vendas produtos para a entidade em questão.
    /// </summary>
    /// <returns>Dicionário onde a chave é a entidade e o valor são os produtos dessa entidade.</returns>
    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade()
    {
        // Uses only the current period's clients, sales and products.
        return GetVendasProdutosPorEntidade(false);
    }

    /// <summary>
    /// Método que retorna as vendas produtos para a entidade em questão.
    /// </summary>
    /// <param name="todasAsVendas">Se true runtime deve usar todas as vendas.</param>
    /// <returns>Dicionário onde a chave é a entidade e o valor são os produtos dessa entidade.</returns>
    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(bool todasAsVendas)
    {
        // Sales rows are joined to their products and grouped by CnpjInicio, so every branch
        // sharing a tax-ID prefix goes into one entry. A network whose sales have no product rows
        // gets no entry. Each call builds new ClienteFilial keys.
        return (
                from cliente in todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes 
                join venda in todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas on cliente.ID equals venda.ClienteID
                select new
                {
                    // Client and sale are kept together so that, after grouping, each product row
                    // still carries its branch's ID and name.
                    cliente,
                    venda,
                }
            )
            .Join(todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto, a => a.venda.ID, vendaProduto => vendaProduto.VendaID, (a, vendaProduto) => new { a, vendaProduto })
            .GroupBy(a => a.a.cliente.CnpjInicio, b => new { vendaProduto = b.vendaProduto, cliente = b.a.cliente })
            .Select(g => new
            {
                g,
                clientesFilhos = g.Select(cliente => (cliente.cliente.ID, cliente.cliente.Nome)).Distinct().ToArray()
            })
            .Select(a => new
            {
                ClienteAgrupado = new ClienteFilial(a.clientesFilhos, a.g.First().cliente.Nome, a.g.Key, a.clientesFilhos.Length),
                VendasProdutos = a.g.Select(x => x.vendaProduto)
            })
            .ToDictionary(
                x => (Entidade)x.ClienteAgrupado,
                x => x.VendasProdutos
            );
    }

    /// <summary>
    /// Método que retorna as vendas produtos para a entidade em questão no período definido.
    /// </summary>
    /// <param name="dataInicial">Data inicial.</param>
    /// <param name="dataFinal">Data final.</param>
    /// <returns>Dicionário onde a chave é a entidade e o valor são os produtos dessa entidade.</returns>
    public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
    {
        // Same as the three-argument overload with todasAsVendas set to false.
        return GetVendasProdutosPorEntidade(dataInicial, dataFinal, false);
    }
}
