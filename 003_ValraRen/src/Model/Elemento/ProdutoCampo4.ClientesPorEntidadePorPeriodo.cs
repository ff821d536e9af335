/*
 * Maps each ProdutoCampo4 to the clients who bought its products in a date range. It inner-joins
 * campo4 entries, products, sale lines, sales and clients, then filters by sale emission date and
 * groups by campo4 entry.
 */
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo4 : IElemento, IElementoFiltro
    {
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial,
            DateOnly dataFinal, bool todasAsVendas)
        {

            // Every source below switches on the same todasAsVendas flag, so the joins read either
            // the full collections or the ForaPeriodo ones.
            var produtoCampos4 = todasAsVendas
                ? _virtualDatabase.TodosProdutosCampos4
                : _virtualDatabase.ProdutosCampos4ForaPeriodo;

            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;

            // Inner joins drop products whose Campo4ID matches no entry, and the later joins drop
            // products without sale lines.
            var produtoCampos4Produtos =
                produtoCampos4.Join(produtos, ProdutoCampo4 => ProdutoCampo4.ID, produto => produto.Campo4ID,
                    (ProdutoCampo4, produto) => new { ProdutoCampo4, produto });

            var vendasProduto = todasAsVendas
                ? _virtualDatabase.TodasVendasProduto
                : _virtualDatabase.VendasProdutoForaPeriodo;

            var produtoCampos4ProdutosVendasProduto = produtoCampos4Produtos.Join(vendasProduto,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto });

            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            var produtoCampos4ProdutosVendaProdutoVendas = produtoCampos4ProdutosVendasProduto.Join(vendas,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new { a, venda });

            var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;

            // Both Emissao bounds are inclusive. A client appears once per matching sale line, so
            // repeat buyers are listed repeatedly.
            var grouped = produtoCampos4ProdutosVendaProdutoVendas
                .Join(clientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
                .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
                .GroupBy(a => a.a.a.a.ProdutoCampo4, a => a.cliente);

            // GroupBy keys are distinct, so ToDictionary meets no duplicate key. Entries with no
            // sale in range get no key at all.
            var result = grouped.Select(g => new { ProdutoCampo4 = g.Key, Clientes = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.ProdutoCampo4, x => x.Clientes);

            return result;
        }
    }
}
