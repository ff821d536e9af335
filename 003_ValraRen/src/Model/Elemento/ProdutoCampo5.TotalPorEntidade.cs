/*
 * Builds per-entity lookups over product field-5 records by chaining LINQ joins from field-5
 * records to products, then to sales lines, and, for clients, on to sales and clients. One method
 * maps each field-5 record to the clients who bought its products. The other counts distinct
 * field-5 records per entity produced by another filter element's sales query. The short overloads
 * pass false for `todasAsVendas`.
 */
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.VirtualDatabase.Helpers;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento;

public partial class ProdutoCampo5 : IElemento, IElementoFiltro
{
    /// <summary>
    /// Field-5 records with no matching sale never become keys, and a client appears once per
    /// matching sales line, so repeat purchases repeat the client.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(
        IEnumerable<Venda> vendas, 
        IEnumerable<VendaProduto> vendasProdutos)
    {
        var query = _virtualDatabase
            .ProdutosCampos5ForaPeriodo
            .Join(
                _virtualDatabase.ProdutosForaPeriodo,
                ProdutoCampo5 => ProdutoCampo5.ID,
                produto => produto.Campo5ID,
                (ProdutoCampo5, produto) => new { ProdutoCampo5, produto })
            .Join(
                vendasProdutos,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto })
            .Join(
                vendas,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new { a, venda })
            .Join(
                _virtualDatabase.ClientesForaPeriodo,
                a => a.venda.ClienteID,
                cliente => cliente.ID,
                (a, cliente) => new { a, cliente })
            .Select(a => new
            {
                ProdutoCampo5 = a.a.a.a.ProdutoCampo5,
                Cliente = a.cliente
            })
            .GroupBy(g => g.ProdutoCampo5, g => g.Cliente)
            .Select(g => new
            {
                ProdutoCampo5 = g.Key,
                Clientes = g.Select(x => x)
            });

        // GroupBy already gives one group per field-5 record, so ToDictionary meets no duplicate
        // key here.
        var entidadePorCliente = query.ToDictionary(x => (Entidade)x.ProdutoCampo5, x => x.Clientes);

        return entidadePorCliente;
    }

    /// <summary>
    /// Obtem os produtos campos 5 disponíveis dentro do PeríodoSelecionado.
    /// Retorna a quantidade de produtos campos 5
    /// </summary>
    public Dictionary<Entidade, dynamic> GetTotalPorEntidade(IElementoFiltro elemento)
    {
        return GetTotalPorEntidade(elemento, false);
    }

    /// <summary>
    /// Obtem os produtos campos 5 disponíveis dentro do PeríodoSelecionado.
    /// Retorna a quantidade de produtos campos 5.
    /// </summary>
    public Dictionary<Entidade, dynamic> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
    {
        // The flag picks both collections and is passed on to the element's sales query, so all
        // three sources follow the same scope.
        var produtosCampos5 = todasAsVendas ? _virtualDatabase.TodosProdutosCampos5 : _virtualDatabase.ProdutosCampos5;
        var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;

        // Each item of the element's query carries both the entity and its sales line, and
        // grouping is by that entity.
        var query = produtosCampos5
            .Join(
                produtos,
                produtoCampo5 => produtoCampo5.ID,
                produto => produto.Campo5ID,
                (produtoCampo5, produto) => new { produtoCampo5, produto })
            .Join(
                elemento.GetQueryVendasProdutos(todasAsVendas),
                a => a.produto.ID,
                entidade => entidade.vendaProduto.ProdutoID,
                (a, entidade) => new { a, entidade })
            .Select(a => new
            {
                Entidade = a.entidade.entidade,
                ProdutoCampo5 = a.a.produtoCampo5
            })
            .GroupBy(g => g.Entidade, g => g.ProdutoCampo5);

        // Counts distinct field-5 IDs, so an entity that sold three products, two of them sharing
        // one field-5, gets 2; entities with no match are absent.
        var entidadePorQtdTotalProdCampo5 = query
            .Select(g => new
            {
                Elemento = g.Key,
                ProdutosCampos5 = g.Select(x => x.ID)
                       .Distinct()
                       .Count()
            })
            .ToDictionary(x => x.Elemento, x => (dynamic)x.ProdutosCampos5);

        return entidadePorQtdTotalProdCampo5;
    }

    /// <summary>
    /// Obtém o total de produtos campos 5 distintos dado um período
    /// </summary>
    public Dictionary<Entidade, dynamic> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
    {
        // Delegates with false for `todasAsVendas`, keeping the given date range.
        return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
    }
}
