/*
 * Groups sales by their ProdutoCampo3 entity by chaining inner joins: ProdutoCampo3 to Produto
 * through Campo3ID, Produto to VendaProduto through ProdutoID, and VendaProduto to Venda through
 * VendaID. The first overload picks its collections from _virtualDatabase and filters by emission
 * date, while the second joins caller-supplied sales and sale items. Both cast the ProdutoCampo3
 * key to Entidade in the returned dictionary.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo3 : IElemento, IElementoFiltro
    {
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var produtosCampos3 = !todasAsVendas ? _virtualDatabase.ProdutosCampos3ForaPeriodo : _virtualDatabase.TodosProdutosCampos3;
            var produtos = !todasAsVendas ? _virtualDatabase.ProdutosForaPeriodo : _virtualDatabase.TodosProdutos;

            var ProdutosCampos3Produtos = produtosCampos3.Join(
                produtos,
                ProdutoCampo3 => ProdutoCampo3.ID,
                produto => produto.Campo3ID,
                (ProdutoCampo3, produto) => new { ProdutoCampo3, produto });

            var produtosVendas = !todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto;

            var vendasProdutos = ProdutosCampos3Produtos.Join(
                produtosVendas,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto });

            var vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;

            var join = vendasProdutos.Join(
                vendas,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new { a, venda });

            // Both bounds are inclusive, so dataInicial equal to dataFinal keeps only sales
            // emitted on that day.
            var vendasValidas = join.Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal);

            // A sale is listed once per matching item row, so a sale with two products in the same
            // ProdutoCampo3 appears twice in that entity's list. Entities with no sale in range
            // get no key.
            var result = vendasValidas
                .Select(a => new { a.a.a.ProdutoCampo3, venda = a.venda })
                .GroupBy(a => a.ProdutoCampo3)
                .Select(g => new
                {
                    ProdutoCampo3 = g.Key,
                    Vendas = g.Select(x => x.venda)
                })
                .ToDictionary(x => (Entidade)x.ProdutoCampo3, x => x.Vendas);

            return result;
        }

        /// <summary>
        /// Products and ProdutoCampo3 always come from the full collections, and sale items whose
        /// VendaID matches no supplied sale are dropped by the inner join.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var result = _virtualDatabase.TodosProdutosCampos3.Join(
                _virtualDatabase.TodosProdutos,
                ProdutoCampo3 => ProdutoCampo3.ID,
                produto => produto.Campo3ID,
                (ProdutoCampo3, produto) => new { ProdutoCampo3, produto })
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
                .Select(a => new { a.venda, a.a.a.ProdutoCampo3 })
                .GroupBy(x => x.ProdutoCampo3)
                .Select(g => new
                {
                    ProdutoCampo3 = g.Key,
                    Vendas = g.Select(x => x.venda)
                })
                .ToDictionary(x => (Entidade)x.ProdutoCampo3, x => x.Vendas);

            return result;
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade()
        => GetClientesPorEntidade(false);
    }
}
