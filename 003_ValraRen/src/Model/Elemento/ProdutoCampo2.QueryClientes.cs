using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento;

public partial class ProdutoCampo2 : IElemento, IElementoFiltro
{
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
    {
        var produtosCampos2 = todasAsVendas ? _virtualDatabase.TodosProdutosCampos2 : _virtualDatabase.ProdutosCampos2;
        var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;
        // Inner joins drop a ProdutoCampo2 record that no product references, and likewise any
        // product without sale items, so only records with an actual customer appear.
        var produtosCampos2_produto = produtosCampos2.Join(produtos,
            (produtoCampo2) => produtoCampo2.ID,
            (produto) => produto.Campo2ID,
            (produtoCampo2, produto) => new { produtoCampo2, produto });
        var todasVendasProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;
        var produtosCampos2_produtos_vendaProduto = produtosCampos2_produto.Join(todasVendasProduto, (a) => a.produto.ID, (vendaProduto) => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto });
        var todasVendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;
        var produtosCampos2_produtos_vendaProduto_venda = produtosCampos2_produtos_vendaProduto.Join(todasVendas, (a) => a.vendaProduto.VendaID, (venda) => venda.ID, (a, venda) => new { a, venda });
        var todosClientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;
        var produtosCampos2_produtos_vendaProduto_venda_cliente = produtosCampos2_produtos_vendaProduto_venda.Join(todosClientes, (a) => a.venda.ClienteID, (cliente) => cliente.ID, (a, cliente) => new { a, cliente });

        // Grouping on the anonymous (produtoCampo2, cliente) key collapses repeats: a customer who
        // bought two products of one record across three sales yields one pair, not three.
        return produtosCampos2_produtos_vendaProduto_venda_cliente.GroupBy(
            (g) => new { produtoCampo2 = g.a.a.a.produtoCampo2, cliente = g.cliente },
            (g) => g.a.venda).Select(g => ((Entidade)g.Key.produtoCampo2, g.Key.cliente));
    }
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
    {
        // Passes false as the third argument, alongside the date range.
        return GetQueryClientes(dataInicial, dataFinal, false);
    }
}
