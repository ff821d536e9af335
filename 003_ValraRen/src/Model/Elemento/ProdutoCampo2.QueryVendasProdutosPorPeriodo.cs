/*
 * Builds lazy LINQ join queries that link each product Campo2 record through its products to their
 * sale items and sales. Each result pairs the Campo2 record, typed as Entidade, with one
 * VendaProduto row. One overload filters sales by emission date, and the other restricts rows to
 * caller-supplied sales and sale items.
 */
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento
{
    /// <summary>
    /// Representa um Campo2 de produto.
    /// Esta classse também é um filtro.
    /// </summary>
    public partial class ProdutoCampo2 : IElemento, IElementoFiltro
    {
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var baseQuery =
                from produto in todasAsVendas ? _virtualDatabase.TodosProdutosCampos2 : _virtualDatabase.ProdutosCampos2ForaPeriodo
                join produtoPagination in todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo on produto.ID equals produtoPagination.Campo2ID
                join vendaProduto in todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo on produtoPagination.ID equals vendaProduto.ProdutoID
                join venda in todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo on vendaProduto.VendaID equals venda.ID
                where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
                select ((Entidade)produto, vendaProduto);

            return baseQuery;
        }
        public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<ValraRen.VirtualDatabase.DataModel.Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // There is no date filter here. Inner joins drop sale items whose VendaID matches no
            // given sale.
            var baseQuery =
                from produto in _virtualDatabase.ProdutosCampos2ForaPeriodo
                join produtoPagination in _virtualDatabase.ProdutosForaPeriodo on produto.ID equals produtoPagination.Campo2ID
                join vendaProduto in vendasProdutos on produtoPagination.ID equals vendaProduto.ProdutoID
                join venda in vendas on vendaProduto.VendaID equals venda.ID
                select ((Entidade)produto, vendaProduto);

            return baseQuery;
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
        {
            // This passes false to the overload that takes a flag.
            return GetQueryClientes(false);
        }
    }
}
