/*
 * Builds lazy LINQ queries that pair each sale item with the ProdutoCampo4 element of its product,
 * cast to Entidade. Each query runs an inner-join chain: element ID to product Campo4ID, product
 * ID to item ProdutoID, then item VendaID to sale ID. The sources are read from _virtualDatabase
 * only when the result is enumerated.
 */
using ValraRen.VirtualDatabase;
using ValraRen.VirtualDatabase.DataModel;
using Microsoft.Data.Sqlite;
using Cyreren.Services;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo4 : IElemento, IElementoFiltro
    {

        /// <summary>
        /// todasAsVendas switches all four sources together, so full and ForaPeriodo sets are never
        /// mixed. The date check includes both ends: with dataInicial equal to dataFinal, only
        /// sales emitted that day remain. Inner joins drop items whose product or sale has no
        /// match. Duplicate IDs on any side repeat the pair.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
            => (todasAsVendas ? _virtualDatabase.TodosProdutosCampos4 : _virtualDatabase.ProdutosCampos4ForaPeriodo)
            .Join(todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo,
                  ProdutoCampo4 => ProdutoCampo4.ID,
                  produto => produto.Campo4ID,
                  (ProdutoCampo4, produto) => new { ProdutoCampo4, produto })
            .Join(todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo,
                   produto => produto.produto.ID,
                   vendaProduto => vendaProduto.ProdutoID,
                   (produto, vendaProduto) => new { produto, vendaProduto })
            .Join(todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo,
                 vendaProduto => vendaProduto.vendaProduto.VendaID,
                 venda => venda.ID,
                 (vendaProduto, venda) => new { vendaProduto, venda })
            .Where(produto => produto.venda.Emissao >= dataInicial && produto.venda.Emissao <= dataFinal)
            .Select(vendaProduto => ((Entidade)vendaProduto.vendaProduto.produto.ProdutoCampo4, vendaProduto.vendaProduto.vendaProduto));
        /// <summary>
        /// No date filter is applied, so the caller's sequences alone decide which sales count. The
        /// element and product side always comes from the ForaPeriodo sets.
        /// </summary>
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
            => _virtualDatabase.ProdutosCampos4ForaPeriodo
       .Join(_virtualDatabase.ProdutosForaPeriodo,
             ProdutoCampo4 => ProdutoCampo4.ID,
             produto => produto.Campo4ID,
             (ProdutoCampo4, produto) => new { ProdutoCampo4, produto })
       .Join(vendasProdutos,
              produto => produto.produto.ID,
              vendaProduto => vendaProduto.ProdutoID,
              (produto, vendaProduto) => new { produto, vendaProduto })
       .Join(vendas,
            vendaProduto => vendaProduto.vendaProduto.VendaID,
            venda => venda.ID,
            (vendaProduto, venda) => new { vendaProduto, venda })
       .Select(vendaProduto => ((Entidade)vendaProduto.vendaProduto.produto.ProdutoCampo4, vendaProduto.vendaProduto.vendaProduto));
        /// <summary>
        /// Calls the overload with false.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
            => GetQueryClientes(false);

    }
}
