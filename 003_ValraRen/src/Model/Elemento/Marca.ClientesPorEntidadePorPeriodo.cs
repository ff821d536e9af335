/*
 * Builds, for a date range, a map from each brand to the customers who bought its products, by
 * chaining inner joins from brands to products, sale items, sales and customers, then filtering on
 * sale date and grouping by brand.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using ValraRen.Services;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class Marca : IElemento, IElementoFiltro
    {
        #region 3.17.3.7. Vendas por Marca

        /// <summary>
        /// A customer appears once per matching sale item, so repeat purchases yield repeated
        /// entries. Brands with no sales in the range get no key.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // The same flag chooses between the full tables and the "ForaPeriodo" sets for all
            // five sources, so the joins stay consistent.
            var marcas = todasAsVendas ? _virtualDatabase.TodasMarcas : _virtualDatabase.MarcasForaPeriodo;
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;

            // Inner joins drop products whose MarcaID matches no brand.
            var marcasEProdutos = marcas
                .Join(produtos, marca => marca.ID, produto => produto.MarcaID, (marca, produto) => new
                {
                    marca,
                    produto
                });

            var vendasProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
            var join = marcasEProdutos
                .Join(vendasProduto, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID,
                    (a, vendaProduto) => new
                    {
                        a,
                        vendaProduto
                    });
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            var marcaEClientesPorProduto = join
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new
                {
                    a,
                    venda
                });

            var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;

            // The date filter runs after all joins and both bounds are inclusive, so equal dates
            // select one day. The grouping key a.a.a.a.marca unwraps the nested join results back
            // to the brand.
            return marcaEClientesPorProduto
                .Join(clientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new
                {
                    a,
                    cliente
                })
                .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
                .GroupBy(a => a.a.a.a.marca, a => a.cliente)
                .Select(g => new { Marca = g.Key, Clientes = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Marca, x => x.Clientes);
        }

        #endregion
    }
}
