/*
 * Computes per-entity totals for brands by chaining LINQ joins over the virtual database's brand,
 * product, sale and client sets. One path maps each brand to the clients who bought its products.
 * The other counts how many distinct brands appear among the sale lines that a filter element
 * supplies. The shorter overloads fill in a false todasAsVendas flag and delegate.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class Marca : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Entities that join to no sale line get no dictionary entry.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<VirtualDatabase.DataModel.Venda> vendas, IEnumerable<VirtualDatabase.DataModel.VendaProduto> vendasProdutos)
        {
            // The chain runs brand to product by MarcaID, to sale line by ProdutoID, to sale by
            // VendaID, then to client by ClienteID. A client is listed once per matching sale
            // line, so one who bought two of a brand's products appears twice.
            return _virtualDatabase.MarcasForaPeriodo
                                   .Join(_virtualDatabase.ProdutosForaPeriodo,
                                         marca => marca.ID,
                                         produto => produto.MarcaID,
                                         (marca, produto) => new { marca, produto })
                                   .Join(vendasProdutos,
                                         a => a.produto.ID,
                                         vendaProduto => vendaProduto.ProdutoID,
                                         (a, vendaProduto) => new { a, vendaProduto })
                                   .Join(vendas,
                                         a => a.vendaProduto.VendaID,
                                         venda => venda.ID,
                                         (a, venda) => new { a, venda })
                                   .Join(_virtualDatabase.ClientesForaPeriodo,
                                         a => a.venda.ClienteID,
                                         cliente => cliente.ID,
                                         (a, cliente) => new { a, cliente })
                                   .GroupBy(a => a.a.a.a.marca,
                                            a => a.cliente)
                                   .Select(g => new { Marca = g.Key, Clientes = g.Select(x => x) })
                                   .ToDictionary(x => x.Marca as Entidade, x => x.Clientes);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            // Uses the filtered sets rather than every sale.
            return GetTotalPorEntidade(elemento, false);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            var marcas = todasAsVendas ? _virtualDatabase.TodasMarcas : _virtualDatabase.Marcas;
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;

            // Groups by the entity in Item1 of each tuple from GetQueryVendasProdutos. Counting
            // distinct brand IDs means sale lines for brands 1, 1 and 2 under one entity give 2.
            return marcas
                   .Join(produtos,
                         mar => mar.ID,
                         prod => prod.MarcaID,
                         (mar, prod) => new { mar, prod })
                   .Join(elemento.GetQueryVendasProdutos(todasAsVendas),
                         a => a.prod.ID,
                         entidade => entidade.Item2.ProdutoID,
                         (a, entidade) => new { a, entidade })
                   .GroupBy(g => g.entidade.Item1, g => g.a.mar)
                   .Select(g => new { Elemento = g.Key, Marcas = g.Select(x => x.ID).Distinct().Count()})
                   .ToDictionary(x => x.Elemento, x => x.Marcas as object);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            // Uses the same date range and passes false for todasAsVendas.
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }
    }
}
