/*
 * Groups sales by brand for the Marca element and returns a dictionary from each brand, as an
 * Entidade, to its sales. Both GetVendasPorEntidade overloads build the same chain. Brands join
 * products on MarcaID, products join sale lines on ProdutoID, and sale lines join sales on
 * VendaID. The result is then grouped by brand. The first overload draws every source from
 * _virtualDatabase and filters by issue date, while the second takes sales and sale lines from the
 * caller and applies no date filter.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;
using VendaDataModel = ValraRen.VirtualDatabase.DataModel.Venda;

namespace ValraRen.Model.Elemento
{
    public partial class Marca : IElemento, IElementoFiltro
    {
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Venda>> GetVendasPorEntidade(
            DateOnly dataInicial,
            DateOnly dataFinal,
            bool todasAsVendas)
        {
            // todasAsVendas picks either the Todas* collections or the ForaPeriodo ones, and the
            // same choice is applied to all four sources so the joins draw from one consistent
            // set.
            var marcas = todasAsVendas ? _virtualDatabase.TodasMarcas : _virtualDatabase.MarcasForaPeriodo;
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;

            var marcasProdutos = marcas.Join(
                produtos,
                marca => marca.ID,
                produto => produto.MarcaID,
                (marca, produto) => new { marca, produto });

            var vendasProdutos =  todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
            var vendasProdutosPorProduto = marcasProdutos.Join(
                vendasProdutos,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto });

            var vendasBase = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            var vendas = vendasProdutosPorProduto.Join(
                vendasBase,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new { a, venda });

            // Both bounds are inclusive: with dataInicial on the 1st and dataFinal on the 31st,
            // sales issued on the 1st and on the 31st are both kept.
            var vendasFiltradas = vendas
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal);

            // The key walks back through the nested anonymous objects to the brand. A sale with
            // two lines for products of the same brand appears twice in that brand's group, and
            // brands with no matching sale get no key at all.
            var vendasAgrupadas = vendasFiltradas.GroupBy(
                a => a.a.a.marca,
                a => a.venda);

            return vendasAgrupadas
                .Select(g => new { Marca = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Marca, x => x.Vendas);
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Venda>> GetVendasPorEntidade(
            IEnumerable<VirtualDatabase.DataModel.Venda> vendas,
            IEnumerable<VirtualDatabase.DataModel.VendaProduto> vendasProdutos)
        {
            // Brands and products always come from the full collections here; only sales and sale
            // lines are narrowed, by the caller's arguments.
            var marcasProdutos = _virtualDatabase.TodasMarcas.Join(
                _virtualDatabase.TodosProdutos,
                marca => marca.ID,
                produto => produto.MarcaID,
                (marca, produto) => new { marca, produto });

            var vendasProdutosPorProduto = marcasProdutos.Join(
                vendasProdutos,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto });

            var vendasFiltradas = vendasProdutosPorProduto.Join(
                vendas,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new { a, venda });

            var vendasAgrupadas = vendasFiltradas.GroupBy(
                a => a.a.a.marca,
                a => a.venda);

            return vendasAgrupadas
                .Select(g => new { Marca = g.Key, Vendas = g.Select(x => x) })
                .ToDictionary(x => (Entidade)x.Marca, x => x.Vendas);
        }

        /// <summary>
        /// The parameterless form passes false to the one-argument overload.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade() => GetClientesPorEntidade(false);
    }
}
