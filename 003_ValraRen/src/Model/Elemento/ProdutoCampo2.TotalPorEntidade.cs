/*
 * Works out, for product Campo2 records, which clients bought their products and how many distinct
 * Campo2 records each entity of another filter element reaches. The data path joins Campo2 records
 * to products by Campo2ID, products to sale lines, then to sales and clients or to the filter
 * element's query. Reads come from the shared _virtualDatabase. Overloads without a flag pass
 * todasAsVendas as false.
 */
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class ProdutoCampo2 : IElemento, IElementoFiltro
{

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        // Inner joins leave out Campo2 records that have no sold product. A client is listed once
        // per matching sale line, so the same client can appear more than once.
        return _virtualDatabase.ProdutosCampos2ForaPeriodo
            .Join(_virtualDatabase.ProdutosForaPeriodo, produtoCampo2 => produtoCampo2.ID,
                produto => produto.Campo2ID, (produtoCampo2, produto) => new { produtoCampo2, produto })
            .Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto })
            .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new {a, venda})
            .Join(_virtualDatabase.ClientesForaPeriodo, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
            .GroupBy(a => a.a.a.a.produtoCampo2, a => a.cliente)
            .Select(g => new { produtoCampo2 = g.Key, clientes = g.Select(x => x )})
            .ToDictionary(x => (Entidade)x.produtoCampo2, x => x.clientes);
    }
    
    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
    {
        return GetTotalPorEntidade(elemento, false);
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
    {
        IEnumerable<ValraRen.VirtualDatabase.DataModel.ProdutoCampo2> produtosCampos2 = !todasAsVendas ? _virtualDatabase.ProdutosCampos2 : _virtualDatabase.TodosProdutosCampos2;
        IEnumerable<VirtualDatabase.DataModel.Produto> produtos = !todasAsVendas ? _virtualDatabase.Produtos : _virtualDatabase.TodosProdutos;

        // Three products sharing two Campo2 IDs in one entity's sale lines give that entity a
        // count of 2.
        var produtosCampos2ComProdutos = produtosCampos2
            .Join(produtos, produtoCampo2 => produtoCampo2.ID,
                produto => produto.Campo2ID, (produtoCampo2, produto) => new { produtoCampo2, produto })
            .Join(elemento.GetQueryVendasProdutos(todasAsVendas), a => a.produto.ID, entidade => entidade.vendaProduto.ProdutoID, (a, entidade) => new { a, entidade })
            .GroupBy(a => a.entidade.entidade, a => a.a.produtoCampo2)
            .Select(g => new { entidade = g.Key, produtosCampos2 = g.Select(x => x.ID).Distinct().Count() });

        // Entities with no matching product get no key.
        return produtosCampos2ComProdutos
            .ToDictionary(x => x.entidade, x => (object)x.produtosCampos2);
    }

    public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
    {
        // Passes todasAsVendas as false.
        return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
    }
}
