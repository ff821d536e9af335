/*
 * Maps each product line to the clients who bought from it, by joining lines, products, sale
 * items, sales and clients in that order. A flag picks the Todas collections of the virtual
 * database or the default ones. The date overload passes its range on with the flag set to false.
 */
namespace ValraRen.Model.Elemento;

public partial class Linha : IElemento, IElementoFiltro
{
    public Dictionary<ValraRen.VirtualDatabase.DataModel.Entidade, IEnumerable<ValraRen.VirtualDatabase.DataModel.Cliente>>
        GetClientesPorEntidade(bool todasAsVendas)
    {
        // The same flag picks the source for all five collections, so the chain never mixes Todas
        // collections with default ones.
        var linhas = !todasAsVendas ? _virtualDatabase.Linhas : _virtualDatabase.TodasLinhas;
        var produtos = !todasAsVendas ? _virtualDatabase.Produtos : _virtualDatabase.TodosProdutos;
        
        var linhasEProdutos = linhas.Join(produtos, linha => linha.ID, produto => produto.LinhaID,
            (linha, produto) => new {linha, produto});
        
        var vendasProduto = !todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;

        var linhaProdutoVendaProdutos = linhasEProdutos.Join(vendasProduto, a => a.produto.ID,
            vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new {a, vendaProduto});

        var vendas = !todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas;
        var linhaProdutoVendaProdutosVendas = linhaProdutoVendaProdutos.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID,
            (a, venda) => new {a, venda});

        var clientes = !todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;
        
        // Only inner joins are used, so a line with no sold product never becomes a key. A client
        // appears once for each matching sale item, so two items bought by one client list that
        // client twice.
        var clientesPorEntidade =
            linhaProdutoVendaProdutosVendas.Join(clientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new {a, cliente})
                .GroupBy(g => g.a.a.a.linha, g => g.cliente).Select(g =>
                    new
                    {
                        Linha = g.Key,
                        Clientes = g.Select(x => x) 
                    })
                .ToDictionary(x => x.Linha as ValraRen.VirtualDatabase.DataModel.Entidade, x => x.Clientes)!;
        
        
        return clientesPorEntidade;
        
    }

    public Dictionary<ValraRen.VirtualDatabase.DataModel.Entidade, IEnumerable<ValraRen.VirtualDatabase.DataModel.Cliente>>
        GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
    {
        // Passes false, so a date query reads the default collections.
        return GetClientesPorEntidade(dataInicial, dataFinal, todasAsVendas: false);
    }
    
}
