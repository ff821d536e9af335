using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo4 : IElemento, IElementoFiltro
    {
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
        {
            // The flag chooses all four sources together, so joins never mix the two sets.
            var produtosCampos4 = todasAsVendas ? _virtualDatabase.TodosProdutosCampos4 : _virtualDatabase.ProdutosCampos4;
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;
            var entidadeProdutos = produtosCampos4.Join(produtos, entidade => entidade.ID, produto => produto.Campo4ID, (entidade, produto) => new { entidade, produto });
            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;
            var entidadeVendasProdutos = entidadeProdutos.Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto });
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;
            var entidadeVendas = entidadeVendasProdutos.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda });
            var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;
            // Customers are not deduplicated: one buying two products of the same entity, or one
            // product in two sales, appears twice in that entity's list.
            return entidadeVendas
                .Join(clientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
                .GroupBy(a => a.a.a.a.entidade, a => a.cliente)
                .Select(g => new
                {
                    ProdutoCampo4 = g.Key,
                    Clientes = g.Select(x => x)
                })
                .ToDictionary(x => (Entidade)x.ProdutoCampo4, x => x.Clientes);
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Forwards the date range with false as the third argument.
            return GetClientesPorEntidade(dataInicial, dataFinal, false);
        }
    }
}
