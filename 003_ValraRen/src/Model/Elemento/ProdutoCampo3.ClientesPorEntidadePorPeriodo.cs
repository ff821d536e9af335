/*
 * Builds, for each product partition, the customers who bought its products between two dates.
 * Partitions are inner-joined to products on Campo3ID, then to sale lines on ProdutoID, then to
 * sales on VendaID, then to customers on ClienteID. After the joins, rows are filtered by sale
 * emission date and grouped by partition. The boolean picks, in the same way for every step,
 * between the full collections of _virtualDatabase and their ForaPeriodo counterparts.
 */
using System;
using System.Data;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;
using DataModel = ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    /// <summary>
    /// Campo de Produto que é utilizado para representar uma partição de fornecimento de vendas para produtos.
    /// </summary>
    public partial class ProdutoCampo3 : IElemento, IElementoFiltro
    {

        /// <summary>
        /// Partitions with no sale in the range get no key. Customers are not deduplicated: a
        /// customer appears once per matching sale line. If dataInicial is after dataFinal, the
        /// result is empty.
        /// </summary>
        public Dictionary<DataModel.Entidade, IEnumerable<DataModel.Cliente>> GetClientesPorEntidade(
            DateOnly dataInicial,
            DateOnly dataFinal,
            bool todasAsVendas)
        {
            var produtosCampos3 = todasAsVendas
                ? _virtualDatabase.TodosProdutosCampos3
                : _virtualDatabase.ProdutosCampos3ForaPeriodo;
            var produtos = todasAsVendas
                ? _virtualDatabase.TodosProdutos
                : _virtualDatabase.ProdutosForaPeriodo;

            // Because this is an inner join, partitions without products and products without a
            // partition are dropped here.
            var produtoCampo3Produto = produtosCampos3.Join(
                produtos,
                ProdutoCampo3 => ProdutoCampo3.ID,
                produto => produto.Campo3ID,
                (ProdutoCampo3, produto) => new { ProdutoCampo3, produto });

            var vendasProduto = todasAsVendas
                ? _virtualDatabase.TodasVendasProduto
                : _virtualDatabase.VendasProdutoForaPeriodo;

            var produtoCampo3VendaProduto = produtoCampo3Produto.Join(
                vendasProduto,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto });

            var vendas = todasAsVendas
                ? _virtualDatabase.TodasVendas
                : _virtualDatabase.VendasForaPeriodo;

            var produtoCampo3VendaProdutoVenda = produtoCampo3VendaProduto.Join(
                vendas,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new { a, venda });

            var clientes = todasAsVendas
                ? _virtualDatabase.TodosClientes
                : _virtualDatabase.ClientesForaPeriodo;

            // Both bounds are inclusive. For 1 to 31 January, a sale issued on 31 January is kept.
            var produtoCampo3VendaProdutoVendaCliente = produtoCampo3VendaProdutoVenda.Join(
                clientes,
                a => a.venda.ClienteID,
                cliente => cliente.ID,
                (a, cliente) => new { a, cliente }).Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal);

            // Each key is the partition cast to Entidade. Its value is the group's customer
            // sequence.
            var dict = produtoCampo3VendaProdutoVendaCliente.GroupBy(pvc =>
                pvc.a.a.a.ProdutoCampo3, pvc => pvc.cliente).Select(g => new
                    {
                        ProdutoCampo3 = g.Key, Clientes = g.Select(x => x)
                    })
                .ToDictionary(x => (DataModel.Entidade)x.ProdutoCampo3, x => x.Clientes);

            // ToDictionary garantirá que cada ProdutoCampo3 só tenha uma entrada
            return dict;
        }
    }
}
