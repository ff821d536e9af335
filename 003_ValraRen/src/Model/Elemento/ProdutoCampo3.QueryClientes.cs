/*
 * Lists which clients bought products tied to each ProdutoCampo3 entry, as pairs of entry and
 * client. Sales rows are walked from product field to product, to sale line, to sale and then to
 * client, and repeats are merged into one pair each.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo3 : IElemento, IElementoFiltro
    {
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
        {
            var produtoCampo3 = todasAsVendas ? _virtualDatabase.TodosProdutosCampos3 : _virtualDatabase.ProdutosCampos3;
            
            var produto = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;
            
            // These are inner joins, so a product with no matching Campo3ID or no sale lines
            // yields no pair.
            var joinProdutoCampos3 = produtoCampo3.Join(produto,
                                                        produtoCampo3 => produtoCampo3.ID,
                                                        produto => produto.Campo3ID,
                                                        (produtoCampo3, produto) => new { produtoCampo3, produto });

            var vendaProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;
            
            var joinVendaProduto = joinProdutoCampos3.Join(vendaProduto,
                                                           a => a.produto.ID,
                                                           vendaProduto => vendaProduto.ProdutoID,
                                                           (a, vendaProduto) => new { a, vendaProduto });

            var venda = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;
            var queryVenda = joinVendaProduto.Join(venda, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda });

            var cliente = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;

            var queryCliente = queryVenda.Join(cliente, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente });

            // Grouping on the entry and client keeps only the keys. For example, a client who buys
            // two products with the same Campo3 across three sales still gives one pair.
            return queryCliente.GroupBy(a => new { a.a.a.a.produtoCampo3, a.cliente }, a => a.a.venda)
                                .Select(g => ((Entidade)g.Key.produtoCampo3, g.Key.cliente));
        }

        /// <summary>
        /// Forwards the date range with false as the third argument.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
            => GetQueryClientes(dataInicial, dataFinal, false);
    }
}
