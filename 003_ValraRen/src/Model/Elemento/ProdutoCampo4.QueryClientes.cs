using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class ProdutoCampo4 : IElemento, IElementoFiltro
{

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
    {
        // The same flag picks the source at every stage, so all four joins read from the same set
        // of collections.
        var queryProdutosCampo4 = todasAsVendas ? _virtualDatabase.TodosProdutosCampos4 : _virtualDatabase.ProdutosCampos4;
        var queryProdutos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;
        // Inner join: a ProdutoCampo4 with no matching product, sale item, sale or client drops
        // out of the result.
        var queryProdutosECampo4 = from produtoCampo4 in queryProdutosCampo4
                                   join produto in queryProdutos on produtoCampo4.ID equals produto.Campo4ID
                                   select new { produtoCampo4, produto };

        var queryVendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;
        var queryProdutosECampo4_VendaProduto = from a in queryProdutosECampo4
                                                join vendaproduto in queryVendasProdutos on a.produto.ID equals vendaproduto.ProdutoID
                                                select new { a, vendaproduto };

        var queryVendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;
        var queryProdutosECampo4_VendaProduto_Venda = from a in queryProdutosECampo4_VendaProduto
                                                      join venda in queryVendas on a.vendaproduto.VendaID equals venda.ID
                                                      select new { a, venda };

        var queryClientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;
        // Grouping by the pair keeps one result per distinct ProdutoCampo4 and client. For
        // example, three sales of two products under one ProdutoCampo4 to one client give a single
        // pair. The grouped sales themselves are discarded.
        var queryProdutosECampo4_Cliente = from a in queryProdutosECampo4_VendaProduto_Venda
                                           join cliente in queryClientes on a.venda.ClienteID equals cliente.ID
                                           group a.venda by new
                                           {
                                               // a.a.a walks back through the nested anonymous
                                               // objects to the original ProdutoCampo4.
                                               produtoCampo4 = a.a.a.produtoCampo4,
                                               cliente
                                           } into g
                                           select ((Entidade)g.Key.produtoCampo4, g.Key.cliente);
        // The query is deferred, so it only runs when the caller enumerates it.
        return queryProdutosECampo4_Cliente;
    }

    /// <summary>
    /// Forwards both dates with false as the third argument.
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal) => GetQueryClientes(dataInicial, dataFinal, false);
}
