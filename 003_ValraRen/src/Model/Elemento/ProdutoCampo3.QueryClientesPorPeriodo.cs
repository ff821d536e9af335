/*
 * Pairs each ProdutoCampo3 record with the customers who bought products linked to it, by chaining
 * inner joins from ProdutoCampo3 to product, sale line, sale and customer. One overload chooses
 * the source sets from _virtualDatabase with a flag and filters by sale date. The other joins sale
 * lines and sales passed in by the caller, with no date filter. Both return deferred LINQ queries,
 * so _virtualDatabase is read only when the result is enumerated.
 */
using ValraRen.VirtualDatabase;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class ProdutoCampo3 : IElemento, IElementoFiltro
{
    /// <summary>
    /// Every join is an inner join, so records with no match are dropped. A customer is yielded
    /// once per matching sale line, so the same pair can repeat.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        var produtosCampos3 = todasAsVendas ? _virtualDatabase.TodosProdutosCampos3 : _virtualDatabase.ProdutosCampos3ForaPeriodo;
        var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;

        // The range variable ProdutoCampo3 shadows the class name inside this query only.
        var queryProdutoCampo3Produto = from ProdutoCampo3 in produtosCampos3
                                        join produto in produtos on ProdutoCampo3.ID equals produto.Campo3ID
                                        select new { ProdutoCampo3, produto };

        var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;

        var queryProdutoCampo3ProdutoVendasProduto = from a in queryProdutoCampo3Produto
                                                     join vendaProduto in vendasProdutos on a.produto.ID equals vendaProduto.ProdutoID
                                                     select new { a, vendaProduto };

        var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

        var queryProdutoCampo3ProdutoVendasProdutoVendas = from a in queryProdutoCampo3ProdutoVendasProduto
                                                           join venda in vendas on a.vendaProduto.VendaID equals venda.ID
                                                           select new { a, venda };

        var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;

        var queryProdutoCampo3ProdutoVendasProdutoVendasCliente = from a in queryProdutoCampo3ProdutoVendasProdutoVendas
                                                                  join cliente in clientes on a.venda.ClienteID equals cliente.ID
                                                                  select new { a, cliente };

        // The date test runs after all joins and includes both ends: with dataInicial equal to
        // dataFinal, only sales emitted on that one day remain.
        return from a in queryProdutoCampo3ProdutoVendasProdutoVendasCliente
               where a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal
               select (a.a.a.a.ProdutoCampo3 as Entidade, a.cliente);
    }

    /// <summary>
    /// Products and customers always come from the ForaPeriodo sets. Any period limit must already
    /// be applied to vendas and vendasProdutos, which are matched to each other on VendaID.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        var queryProdutoCampo3Produto = from ProdutoCampo3 in _virtualDatabase.ProdutosCampos3ForaPeriodo
                                        join produto in _virtualDatabase.ProdutosForaPeriodo on ProdutoCampo3.ID equals produto.Campo3ID
                                        select new { ProdutoCampo3, produto };

        var queryProdutoCampo3ProdutoVendasProduto = from a in queryProdutoCampo3Produto
                                                     join vendaProduto in vendasProdutos on a.produto.ID equals vendaProduto.ProdutoID
                                                     select new { a, vendaProduto };

        var queryProdutoCampo3ProdutoVendasProdutoVendas = from a in queryProdutoCampo3ProdutoVendasProduto
                                                           join venda in vendas on a.vendaProduto.VendaID equals venda.ID
                                                           select new { a, venda };

        return from a in queryProdutoCampo3ProdutoVendasProdutoVendas
               join cliente in _virtualDatabase.ClientesForaPeriodo on a.venda.ClienteID equals cliente.ID
               select (a.a.a.ProdutoCampo3 as Entidade, cliente);
    }
}
