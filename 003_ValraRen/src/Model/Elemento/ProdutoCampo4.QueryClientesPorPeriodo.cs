/*
 * Pairs each ProdutoCampo4 with the clients whose sales include a product linked to it, by
 * inner-joining ProdutoCampo4 to products, sale items, sales and clients in turn. The first
 * overload picks every source set by the todasAsVendas flag and keeps only sales whose Emissao
 * lies within a date range. The second overload takes sales and sale items from the caller, reads
 * the other sets from the ForaPeriodo collections, and applies no date filter. Both return
 * deferred LINQ queries, and a pair appears once per matching sale item, so duplicates are
 * expected.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo4 : IElemento, IElementoFiltro
    {
        /// <summary>
        /// When todasAsVendas is true every source set is the full collection; otherwise each comes
        /// from its ForaPeriodo counterpart, so all four joins read from the same family of sets.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var produtosCampos4    = todasAsVendas ? _virtualDatabase.TodosProdutosCampos4 : _virtualDatabase.ProdutosCampos4ForaPeriodo;
            var produtos           = todasAsVendas ? _virtualDatabase.TodosProdutos        : _virtualDatabase.ProdutosForaPeriodo;
            // Inner join: products whose Campo4ID matches no ProdutoCampo4 are dropped, and a
            // ProdutoCampo4 with three products yields three rows.
            var produtosCampos4X   = produtosCampos4.Join(
                                        produtos,
                                        ProdutoCampo4      => ProdutoCampo4.ID,
                                        produto            => produto.Campo4ID,
                                        (ProdutoCampo4, produto) => new { ProdutoCampo4, produto }
                                    );
            var vendasProdutos     = todasAsVendas ? _virtualDatabase.TodasVendasProduto   : _virtualDatabase.VendasProdutoForaPeriodo;
            // Produces one row per sale item, so a sale with two items of the same ProdutoCampo4
            // later gives two identical pairs.
            var vendasProdutosX    = produtosCampos4X.Join(
                                        vendasProdutos,
                                        a               => a.produto.ID,
                                        vendaProduto    => vendaProduto.ProdutoID,
                                        (a, vendaProduto) => new { a, vendaProduto }
                                    );
            var vendas             = todasAsVendas ? _virtualDatabase.TodasVendas          : _virtualDatabase.VendasForaPeriodo;
            var vendasX            = vendasProdutosX.Join(
                                        vendas,
                                        a         => a.vendaProduto.VendaID,
                                        venda     => venda.ID,
                                        (a, venda) => new { a, venda }
                                    );
            var clientes    = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;
            // The date filter is inclusive at both ends and runs after all joins, so dataInicial
            // equal to dataFinal keeps only that day's sales. The four nested anonymous wrappers
            // are why the Select reaches ProdutoCampo4 through a.a.a.a.
            var result      = vendasX.Join(
                                clientes,
                                a         => a.venda.ClienteID,
                                cliente   => cliente.ID,
                                (a, cliente) => new { a, cliente }
                            ).Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
                            .Select(a => ((Entidade)a.a.a.a.ProdutoCampo4, a.cliente));

            // Nothing runs until enumeration, and each enumeration repeats the joins against the
            // sets' contents at that moment.
            return result;
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var produtosCampos4X   = _virtualDatabase.ProdutosCampos4ForaPeriodo.Join(
                                        _virtualDatabase.ProdutosForaPeriodo,
                                        ProdutoCampo4      => ProdutoCampo4.ID,
                                        produto            => produto.Campo4ID,
                                        (ProdutoCampo4, produto) => new { ProdutoCampo4, produto }
                                    );
            var vendasProdutosX    = produtosCampos4X.Join(
                                        vendasProdutos,
                                        a           => a.produto.ID,
                                        vendaProduto    => vendaProduto.ProdutoID,
                                        (a, vendaProduto) => new { a, vendaProduto }
                                    );
            var vendasX            = vendasProdutosX.Join(
                                        vendas,
                                        a         => a.vendaProduto.VendaID,
                                        venda     => venda.ID,
                                        (a, venda) => new { a, venda }
                                    );
            // The pair is built in the join's result selector, so the path to ProdutoCampo4 has
            // one wrapper fewer than in the first overload.
            var result             = vendasX.Join(
                                _virtualDatabase.ClientesForaPeriodo,
                                a         => a.venda.ClienteID,
                                cliente   => cliente.ID,
                                (a, cliente) => ((Entidade)a.a.a.ProdutoCampo4,cliente)
                            );

            return result;
        }
    }
}
