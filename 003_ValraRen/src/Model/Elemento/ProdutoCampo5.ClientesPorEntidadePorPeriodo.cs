/*
 * Maps each ProdutoCampo5 record to the clients who bought its products in sales dated within a
 * range. It chains inner joins from Campo5 through products, sale items and sales to clients, then
 * groups the result. A flag picks either the full lists or the ForaPeriodo lists from
 * _virtualDatabase.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    // Mantenha como Campo5 por compatibilidade
    public partial class ProdutoCampo5 : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Both dates are inclusive. A Campo5 with no matching sale in the range gets no key at
        /// all, rather than an empty list.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Produto Campo5
            var listaProdutoCampos5 = todasAsVendas ? _virtualDatabase.TodosProdutosCampos5 : _virtualDatabase.ProdutosCampos5ForaPeriodo;
            var listaProdutos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;
            // Inner joins drop any product whose Campo5ID matches no record, and any record that
            // has no products.
            var primeiraJuncao = listaProdutoCampos5.Join(listaProdutos, ProdutoCampo5 => ProdutoCampo5.ID, produto => produto.Campo5ID, (ProdutoCampo5, produto) => new { ProdutoCampo5, produto });

            // Vendas x Produto Campo5
            var listaVendasProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
            var segundaJuncao = primeiraJuncao.Join(listaVendasProduto, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto });

            // Vendas
            var listaVendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            var terceiraJuncao = segundaJuncao.Join(listaVendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda });

            // Clientes
            var listaClientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;
            // A client appears once per matching sale item, so two purchases, or two products in
            // one sale, give duplicates in its list.
            var final = terceiraJuncao.Join(listaClientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
            .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
            .Select(a => new { a.a.a.a.ProdutoCampo5, a.cliente })
            .GroupBy(g => g.ProdutoCampo5)
            .Select(g => new { ProdutoCampo5 = g.Key, Clientes = g.Select(x => x.cliente) });
            // Group keys are distinct, so ToDictionary never meets a duplicate key.
            return final.ToDictionary(x => x.ProdutoCampo5 as Entidade, x => x.Clientes);
        }
    }
}
