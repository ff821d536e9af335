/*
 * Maps each ProdutoCampo1 that has sales to the clients who bought its products by chaining joins
 * from campo to product, sale line, sale and client, then grouping. The date-range overload
 * forwards to a three-argument overload.
 */
namespace ValraRen.Model.Elemento;

using VirtualDatabase.DataModel;

public partial class ProdutoCampo1 : IElemento, IElementoFiltro {

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas) {
        return (
            from ProdutoCampo1 in (!todasAsVendas ? _virtualDatabase.ProdutosCampos1 : _virtualDatabase.TodosProdutosCampos1)
            join produto in (!todasAsVendas ? _virtualDatabase.Produtos : _virtualDatabase.TodosProdutos)
                on ProdutoCampo1.ID equals produto.Campo1ID
            select new { ProdutoCampo1, produto }
        ).Join(!todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto,
            a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID,
            (a, vendaProduto) => new { a, vendaProduto })
       .Join(!todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas,
            a => a.vendaProduto.VendaID, venda => venda.ID,
            (a, venda) => new { a, venda })
       .Join(!todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes,
            a => a.venda.ClienteID, cliente => cliente.ID,
            (a, cliente) => new { a, cliente })
       .GroupBy(a => a.a.a.a.ProdutoCampo1, a => a.cliente)
       .Select(g => new { ProdutoCampo1 = g.Key, Clientes = g.Select(x => x) })
       .ToDictionary(x => (Entidade)x.ProdutoCampo1, x => x.Clientes);
    }

    /// <summary>
    /// Passes false as the third argument.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal) {
        return GetClientesPorEntidade(dataInicial, dataFinal, false);
    }
}
