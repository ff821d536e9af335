/*
 * Maps entities to subgroup data built from sales by joining subgroups to products and then to
 * sale lines, sales and clients. GetClientesPorEntidade groups the joined clients under each
 * subgroup, which is cast to Entidade for the key. GetTotalPorEntidade counts the distinct
 * subgroups each entity bought, taking (entity, sale line) pairs from the filter element. The
 * shorter overloads pass false for todasAsVendas.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class Subgrupo : IElemento, IElementoFiltro
{
    /// <summary>
    /// Método utilizado como agregador para obter os clientes que compraram cada subgrupo
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        => _virtualDatabase.SubgruposForaPeriodo
            .Join(_virtualDatabase.ProdutosForaPeriodo,
                subgrupo => subgrupo.ID,
                produto => produto.SubgrupoID,
                (subgrupo, produto) => new { subgrupo, produto })
            .Join(vendasProdutos,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto })
            .Join(vendas,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new { a, venda })
            .Join(_virtualDatabase.ClientesForaPeriodo,
                a => a.venda.ClienteID,
                cliente => cliente.ID,
                (a, cliente) => new { a, cliente })
            .GroupBy(a => a.a.a.a.subgrupo, a => a.cliente)
            .Select(g => new { Key = g.Key, Clientes = g.Select(x => x) })
            .ToDictionary(x => (Entidade)x.Key, x => x.Clientes);

    /// <summary>
    /// Same as the two-argument overload with todasAsVendas set to false.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        => GetTotalPorEntidade(elemento, false);

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
    {
        IEnumerable<VirtualDatabase.DataModel.Produto> ProdutosVM = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;
        IEnumerable<ValraRen.VirtualDatabase.DataModel.Subgrupo> SubgruposVM = todasAsVendas ? _virtualDatabase.TodosSubgrupos : _virtualDatabase.Subgrupos;

        // Item1 is the entity key and Item2 the sale line. Distinct stops a subgroup counting
        // twice: an entity whose lines cover products P1 and P2 of subgroup S1 and P3 of S2 gets
        // 2. Entities with no joined lines are left out.
        return SubgruposVM.Join(ProdutosVM, subgrupo => subgrupo.ID, produto => produto.SubgrupoID, (subgrupo, produto) => new { subgrupo, produto })
            .Join(elemento.GetQueryVendasProdutos(todasAsVendas), a => a.produto.ID, entidade => entidade.Item2.ProdutoID, (a, entidade) => new { a, entidade })
            .GroupBy(a => a.entidade.Item1, a => a.a.subgrupo)
            .Select(g => new { Key = g.Key, Value = g.Select(x => x.ID).Distinct().Count() })
            .ToDictionary(x => x.Key, x => (object)x.Value);
    }

    /// <summary>
    /// Passes false as the fourth argument, todasAsVendas.
    /// </summary>
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        => GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
}
