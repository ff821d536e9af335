/*
 * Builds per-entity aggregates for product groupings by joining product-grouping, product,
 * sale-line, sale and client collections from _virtualDatabase. GetClientesPorEntidade links each
 * grouping to the clients who bought its products. The GetTotalPorEntidade overloads count
 * distinct groupings per entity from the sale lines that the given filter element supplies. The
 * shorter overloads pass false for todasAsVendas.
 */
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo1 : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Retorna um dicionário com a lista de clientes que já compraram cada produto_campo1, considerando as vendas informadas.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // All joins are inner joins, so a grouping with no matching sale or client gets no
            // key. A client is listed once per matching sale line and is not deduplicated.
            return (from produtoCampo1 in _virtualDatabase.ProdutosCampos1ForaPeriodo
                    join produto in _virtualDatabase.ProdutosForaPeriodo on produtoCampo1.ID equals produto.Campo1ID
                    select new { ProdutoCampo1 = produtoCampo1, produto })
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
               .GroupBy(a => a.a.a.a.ProdutoCampo1, a => a.cliente)
               .Select(g => new
               {
                   ProdutoCampo1 = g.Key,
                   Clientes = g.Select(x => x)
               })
               .ToDictionary(x => x.ProdutoCampo1 as Entidade, x => x.Clientes);
        }

        /// <summary>
        /// Retorna um dictionary onde a chave é a entidade e o valor é a quantidade de produtos_campo1 distintos nas vendas da entidade.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            // false keeps the default product collections and the filter's default sale scope.
            return GetTotalPorEntidade(elemento, false);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            IEnumerable<ValraRen.VirtualDatabase.DataModel.ProdutoCampo1> produtosCampos1 = todasAsVendas ? _virtualDatabase.TodosProdutosCampos1 : _virtualDatabase.ProdutosCampos1;
            IEnumerable<VirtualDatabase.DataModel.Produto> produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;

            // Each item from GetQueryVendasProdutos pairs an entity (Item1) with a sale line
            // (Item2). For example, an entity with lines for products A and B (grouping 1) and C
            // (grouping 2) gets 2. Entities with no matching line are absent.
            return (from produtoCampo1 in produtosCampos1
                    join produto in produtos on produtoCampo1.ID equals produto.Campo1ID
                    select new
                    {
                        produtoCampo1,
                        produto
                    })
                .Join(elemento.GetQueryVendasProdutos(todasAsVendas),
                     a => a.produto.ID,
                     entidade => entidade.Item2.ProdutoID,
                     (a, entidade) => new { a, entidade })
                .GroupBy(a => a.entidade.Item1, a => a.a.produtoCampo1)
                .Select(g => new
                {
                    Elemento = g.Key,
                    ProdutosCampos1 = g.Select(x => x.ID).Distinct().Count()
                })
                .ToDictionary(x => x.Elemento, x => (object)x.ProdutosCampos1);
        }

        /// <summary>
        /// Retorna um dictionary onde a chave é a entidade e o valor é o total da entidade no período informado.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            // Uses the default scope by passing false for todasAsVendas.
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }
    }
}
