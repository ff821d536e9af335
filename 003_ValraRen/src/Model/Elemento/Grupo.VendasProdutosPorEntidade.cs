/*
 * Groups product-sale rows by the product group they belong to, through inner joins from group to
 * product (by GrupoID), to product sale (by ProdutoID) and to sale (by VendaID). The first
 * overload takes its collections from _virtualDatabase according to a flag and keeps sales whose
 * Emissao falls in a date range. The second takes the sales and product sales from the caller and
 * applies no date filter. Groups with no matching product sale are absent from the result.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;
using VendasProduto = ValraRen.VirtualDatabase.DataModel.VendaProduto;
using Produto = ValraRen.VirtualDatabase.DataModel.Produto;
namespace ValraRen.Model.Elemento
{
	public partial class Grupo : IElemento, IElementoFiltro
    {
        public Dictionary<Entidade, IEnumerable<VendasProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var grupos = !todasAsVendas ? _virtualDatabase.GruposForaPeriodo : _virtualDatabase.TodosGrupos;
            var produtos = !todasAsVendas ? _virtualDatabase.ProdutosForaPeriodo : _virtualDatabase.TodosProdutos;
            var gruposProdutosJoin = grupos.Join(produtos, grupo => grupo.ID, produto => produto.GrupoID, (grupo, produto) => new { grupo, produto });
            var vendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto;

            var grupoProdutoVendaProdutoJoin = gruposProdutosJoin.Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto });
            var vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;

            // Both date bounds are inclusive, so dataInicial equal to dataFinal keeps the sales of
            // that single day.
            return grupoProdutoVendaProdutoJoin.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda })
            .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
            .GroupBy(a => a.a.a.grupo, a => a.a.vendaProduto)
            .Select(g => new
            {
                Grupo = g.Key,
                VendasProdutos = g.Select(x => x)
            })
            .ToDictionary(x => (Entidade)x.Grupo, x => x.VendasProdutos);
        }
		public Dictionary<Entidade, System.Collections.Generic.IEnumerable<VendasProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendasProduto> vendasProdutos)
        {
            // Groups and products always come from the full collections, whatever sales are passed
            // in.
            var gruposProdutosJoin = _virtualDatabase.TodosGrupos.Join(_virtualDatabase.TodosProdutos, grupo => grupo.ID, produto => produto.GrupoID, (grupo, produto) => new { grupo, produto });
            // A product sale is kept only if its VendaID matches a sale in vendas.
            return gruposProdutosJoin.Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto })
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda })
                .GroupBy(a => a.a.a.grupo, a => a.a.vendaProduto)
                .Select(g => new
                {
                    Grupo = g.Key,
                    VendasProdutos = g.Select(x => x)
                })
                .ToDictionary(x => (Entidade)x.Grupo, x => x.VendasProdutos);
        }
	}
}
