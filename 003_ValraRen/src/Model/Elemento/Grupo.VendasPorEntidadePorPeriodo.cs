/*
 * Builds, for each product group, the sales that contain its products. It joins groups to products
 * by group ID, products to sale items by product ID, and sale items to sales by sale ID, then
 * groups the sales by group. One overload reads every source from _virtualDatabase and keeps only
 * sales issued within a date range. The other takes sales and sale items from the caller and
 * applies no date filter.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class Grupo : IElemento, IElementoFiltro
    {

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // When todasAsVendas is false, all four sources switch together to the ForaPeriodo
            // collections, so the joins never mix the two sets.
            var grupos = todasAsVendas ? _virtualDatabase.TodosGrupos : _virtualDatabase.GruposForaPeriodo;

            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;

            var produtosPorGrupo = grupos
                .Join(produtos, grupo => grupo.ID, produto => produto.GrupoID, (grupo, produto) => new { grupo, produto });

            var vendasProdutos = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;

            var produtosPorGrupoDetalhados = produtosPorGrupo
                .Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID,
                    (a, vendaProduto) => new { a, vendaProduto });

            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            // Each sale item yields its own row, so a sale holding two products of one group
            // appears twice in that group's list. Groups without matching sales get no key. Both
            // date bounds are inclusive.
            var vendasPorGrupo = produtosPorGrupoDetalhados.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID,
                (a, venda) => new { a, venda })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(a => a.a.a.grupo, a => a.venda)
                .Select(g => new { Grupo = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => ((Entidade)x.Grupo), x => x.Vendas);

            return vendasPorGrupo;
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // Groups and products always come from the full collections here, so the caller's sets
            // alone limit which sales appear.
            var grupos = _virtualDatabase.TodosGrupos;
            var produtos = _virtualDatabase.TodosProdutos;
            var produtosPorGrupo = grupos
                .Join(produtos, grupo => grupo.ID, produto => produto.GrupoID, (grupo, produto) => new { grupo, produto });

            var produtosPorGrupoDetalhados = produtosPorGrupo
                .Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID,
                    (a, vendaProduto) => new { a, vendaProduto });

            var vendasPorGrupo = produtosPorGrupoDetalhados.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID,
                    (a, venda) => new { a, venda })
                .GroupBy(a => a.a.a.grupo, a => a.venda)
                .Select(g => new { Grupo = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => ((Entidade)x.Grupo), x => x.Vendas);

            return vendasPorGrupo;
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
        {
            // Forwards to the overload with a flag parameter, always passing false.
            return GetClientesPorEntidade(false);
        }

    }
}
