/*
 * Maps each ProdutoCampo1 to the customers who bought its products in an inclusive date range. It
 * chains inner joins from field to product, to sale line, to sale and to customer. It then filters
 * by sale emission date and groups the customers by field.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using LiveChartsCore;
using ValraRen.Helpers.Extensions;
using ValraRen.VirtualDatabase.DataModel;
using Database = ValraRen.VirtualDatabase.DataModel.Database;

namespace ValraRen.Model.Elemento;

public partial class ProdutoCampo1 : IElemento, IElementoFiltro
{

    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal,
        bool todasAsVendas)
    {
        // todasAsVendas picks the full collections for every step; otherwise each step uses the
        // matching ForaPeriodo collection.
        var produtosCampos1 =
            todasAsVendas ? _virtualDatabase.TodosProdutosCampos1 : _virtualDatabase.ProdutosCampos1ForaPeriodo;
        var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;
        // Inner joins drop fields without products, and drop products, lines or sales whose keys
        // find no match.
        var joinProduto = produtosCampos1.Join(produtos,
            ProdutoCampo1 => ProdutoCampo1.ID,
            produto => produto.Campo1ID,
            (ProdutoCampo1, produto) => new { ProdutoCampo1, produto });
        var vendaProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
        var joinVendaProduto = joinProduto.Join(vendaProdutos,
            a => a.produto.ID,
            vendaProduto => vendaProduto.ProdutoID,
            (a, vendaProduto) => new { a, vendaProduto });
        var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
        var joinVenda = joinVendaProduto.Join(vendas,
            a => a.vendaProduto.VendaID,
            venda => venda.ID,
            (a, venda) => new { a, venda });
        var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;
        // The date filter is inclusive at both ends. Fields with no matching sale get no key. A
        // customer appears once per matching sale line, so repeats are kept.
        return joinVenda.Join(clientes,
                a => a.venda.ClienteID,
                cliente => cliente.ID,
                (a, cliente) => new { a, cliente })
            .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
            .GroupBy(a => a.a.a.a.ProdutoCampo1, a => a.cliente)
            .Select(g => new
            {
                ProdutoCampo1 = g.Key, Clientes = g.Select(x => x)
            })
            .ToDictionary(x => (Entidade)x.ProdutoCampo1, x => x.Clientes);
    }
}
