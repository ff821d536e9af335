/*
 * Builds, for each subgroup, the customers who bought its products in a date range. It inner-joins
 * five sources in a fixed chain (subgroups, products, sale items, sales, customers), keeps sales
 * whose issue date falls in the range, and groups the customers by subgroup. The flag picks
 * whether all five sources come from the full sets or the "ForaPeriodo" sets.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Vd = ValraRen.VirtualDatabase.DataModel;


namespace ValraRen.Model.Elemento
{
    public partial class Subgrupo : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Both dates are inclusive. A customer appears once per matching sale item, so a customer
        /// can be repeated within a subgroup. Subgroups with no sale in the range get no key.
        /// </summary>
        public Dictionary<Vd.Entidade, IEnumerable<Vd.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // The same flag drives every source below, so the joins never mix full and
            // "ForaPeriodo" data.
            var subgrupos = !todasAsVendas ? _virtualDatabase.SubgruposForaPeriodo : _virtualDatabase.TodosSubgrupos;
            var produtos = !todasAsVendas ? _virtualDatabase.ProdutosForaPeriodo : _virtualDatabase.TodosProdutos;

            var subgrupoProduto = subgrupos
                .Join(produtos, subgrupo => subgrupo.ID, produto => produto.SubgrupoID,
                (subgrupo, produto) => new { subgrupo, produto });

            var vendasProduto = !todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto;

            // Inner joins drop products without sale items and sale items whose sale or customer
            // is missing.
            var subgrupoProdutoVendasProduto = subgrupoProduto
                .Join(vendasProduto, subgrupoProduto => subgrupoProduto.produto.ID, vendaProduto => vendaProduto.ProdutoID,
                (subgrupoProduto, vendaProduto) => new { subgrupoProduto, vendaProduto });

            var vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;

            var subgrupoProdutoVendasProdutoVendas = subgrupoProdutoVendasProduto
                .Join(vendas, subgrupoProdutoVendasProduto => subgrupoProdutoVendasProduto.vendaProduto.VendaID, venda => venda.ID,
                (subgrupoProdutoVendasProduto, venda) => new { subgrupoProdutoVendasProduto, venda });

            var clientes = !todasAsVendas ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;

            // The date filter runs only after all joins, on the sale's Emissao.
            return subgrupoProdutoVendasProdutoVendas
                .Join(clientes, subgrupoProdutoVendasProdutoVendas => subgrupoProdutoVendasProdutoVendas.venda.ClienteID, cliente => cliente.ID,
                (subgrupoProdutoVendasProdutoVendas, cliente) => new { subgrupoProdutoVendasProdutoVendas, cliente })
                .Where(a => a.subgrupoProdutoVendasProdutoVendas.venda.Emissao >= dataInicial && a.subgrupoProdutoVendasProdutoVendas.venda.Emissao <= dataFinal)
                .GroupBy(
                    a => a.subgrupoProdutoVendasProdutoVendas.subgrupoProdutoVendasProduto.subgrupoProduto.subgrupo,
                    a => a.cliente,
                    (key, g) => new { Subgrupo = key, Clientes = g.Select(x => x) })
                .ToDictionary(x => x.Subgrupo as Vd.Entidade, x => x.Clientes);
        }
    }
}
