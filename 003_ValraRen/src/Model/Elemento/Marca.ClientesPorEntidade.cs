/*
 * Maps each brand to the customers who bought its products by chaining inner joins from brands
 * through products, sale items and sales to customers, then grouping by brand.
 */
using N = ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class Marca : IElemento, IElementoFiltro
{
    public Dictionary<N.Entidade, IEnumerable<N.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
    {
        // With todasAsVendas false the narrower collections are used, and with true the Todas
        // ones; each of the four sources below is picked the same way.
        var marcas = !todasAsVendas ? _virtualDatabase.Marcas : _virtualDatabase.TodasMarcas;
        var produtos = !todasAsVendas ? _virtualDatabase.Produtos : _virtualDatabase.TodosProdutos;
        var produtosJoinMarcas =
            from marca in marcas
            join produto in produtos on marca.ID equals produto.MarcaID
            select new { marca, produto };

        var vendasProduto = !todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;
        var vendasProdutoCompletas =
            from pjm in produtosJoinMarcas
            join vendaProduto in vendasProduto on pjm.produto.ID equals vendaProduto.ProdutoID
            select new { pjm, vendaProduto };

        var vendas = !todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas;
        var vendasCompletas =
            from vpc in vendasProdutoCompletas
            join venda in vendas on vpc.vendaProduto.VendaID equals venda.ID
            select new { vpc, venda };

        
        var clientes = !todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;
        // Brands without sales drop out of the inner joins and get no key. A customer is listed
        // once per matching sale item, so two items of one brand bought by one customer list them
        // twice.
        var clientesComMarca = vendasCompletas
            .Join(clientes, vc => vc.venda.ClienteID, cliente => cliente.ID, (vc, cliente) => new { vc, cliente })
            .GroupBy(c => c.vc.vpc.pjm.marca, c => c.cliente)
            .Select(g => new { Marca = g.Key, Clientes = g.Select(x => x) })
            .ToDictionary(x => (N.Entidade)x.Marca, x => x.Clientes);
        
        return clientesComMarca;
    }

    /// <summary>
    /// Forwards to the three-argument overload with false.
    /// </summary>
    public Dictionary<N.Entidade, IEnumerable<N.Cliente>> GetClientesPorEntidade(DateOnly dataInicial,
        DateOnly dataFinal) => GetClientesPorEntidade(dataInicial, dataFinal, false);
}
