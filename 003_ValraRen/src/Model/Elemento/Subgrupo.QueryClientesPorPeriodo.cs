/*
 * Links subgroups to the clients who bought their products, and counts how many distinct subgroups
 * sold in each period, all by joining subgroup, product, sale item, sale and client tables from
 * _virtualDatabase.
 */
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers.Datas;

namespace ValraRen.Model.Elemento;

public partial class Subgrupo : IElemento, IElementoFiltro
{

    /// <summary>
    /// todasAsVendas picks the full tables or the ForaPeriodo tables for every join source at once.
    /// Both date bounds are inclusive. A pair is yielded per matching sale item, so the same
    /// subgroup and client can repeat.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) => (
        from subgrupo in todasAsVendas ? _virtualDatabase.TodosSubgrupos : _virtualDatabase.SubgruposForaPeriodo
        join produto in todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo on subgrupo.ID equals produto.SubgrupoID
        join vendaProduto in todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo on produto.ID equals vendaProduto.ProdutoID
        join venda in todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo on vendaProduto.VendaID equals venda.ID
        join cliente in todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo on venda.ClienteID equals cliente.ID
        where venda.Emissao >= dataInicial
        where venda.Emissao <= dataFinal
        select ((Entidade)subgrupo, cliente));

    /// <summary>
    /// The caller supplies the sales and sale items, with no date filter here. Subgroups, products
    /// and clients always come from the ForaPeriodo sets.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) => (
        from subgrupo in _virtualDatabase.SubgruposForaPeriodo
        join produto in _virtualDatabase.ProdutosForaPeriodo on subgrupo.ID equals produto.SubgrupoID
        join vendaProduto in vendasProdutos on produto.ID equals vendaProduto.ProdutoID
        join venda in vendas on vendaProduto.VendaID equals venda.ID
        join cliente in _virtualDatabase.ClientesForaPeriodo on venda.ClienteID equals cliente.ID
        select ((Entidade)subgrupo, cliente));

    /// <summary>
    /// Sale items are grouped by the period getPeriodo returns for the sale date. For example,
    /// items in subgroups 4, 4 and 7 within one period count as 2. Periods with no sales get no
    /// key.
    /// </summary>
    public Dictionary<Periodo, object> GetTotalPorPeriodo(Func<DateOnly, Periodo> getPeriodo) =>
        (from venda in _virtualDatabase.Vendas
         join vendaProduto in _virtualDatabase.VendasProduto on venda.ID equals vendaProduto.VendaID
         join produto in _virtualDatabase.Produtos on vendaProduto.ProdutoID equals produto.ID
         group produto.SubgrupoID by getPeriodo(venda.Emissao) into grupoPeriodo
         select new { Periodo = grupoPeriodo.Key, Subgrupos = grupoPeriodo.Distinct().Count() })
        .ToDictionary(x => x.Periodo, object (x) => x.Subgrupos);
}
