/*
 * Maps each product field-2 entry to the clients who bought its products, by chaining inner joins
 * from field-2 entries through products, sale lines and sales to clients in the virtual database,
 * then grouping by entry.
 */
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo2 : IElemento, IElementoFiltro
    {
        #region GetClientesPorEntidade
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
        {
            var entidades = !todasAsVendas ? _virtualDatabase.ProdutosCampos2 : _virtualDatabase.TodosProdutosCampos2;
            var produtos = !todasAsVendas ? _virtualDatabase.Produtos : _virtualDatabase.TodosProdutos;
            // These are inner joins, so an entry with no product, sale line, sale or client is
            // dropped and gets no dictionary key.
            var produtosCampos2Produtos = entidades.Join(produtos,
                ProdutoCampo2 => ProdutoCampo2.ID,
                produto => produto.Campo2ID,
                (ProdutoCampo2, produto) => new { ProdutoCampo2, produto });

            var vendasProduto = !todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;
            // One row per sale line, so a client who bought several times or several products
            // appears repeatedly in its group.
            var produtosCampos2VendasProduto = produtosCampos2Produtos.Join(vendasProduto,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto });

            var vendas = !todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas;
            var produtosCampos2Vendas = produtosCampos2VendasProduto.Join(vendas,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new { a, venda });

            var clientes = !todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;
            var produtosCampos2Clientes = produtosCampos2Vendas.Join(clientes,
                a => a.venda.ClienteID,
                cliente => cliente.ID,
                (a, cliente) => new { a, cliente });

            // The first nested "a" path reaches back to the original field-2 entry.
            return produtosCampos2Clientes
                .GroupBy(a => a.a.a.a.ProdutoCampo2, a => a.cliente)
                    .Select(g => new { ProdutoCampo2 = g.Key, Clientes = g.Select(x => x) })
                    .ToDictionary(x => (Entidade)x.ProdutoCampo2, x => x.Clientes);
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Forwards the dates with false as the third argument.
            return GetClientesPorEntidade(dataInicial, dataFinal, false);
        }
        #endregion
    }
}
