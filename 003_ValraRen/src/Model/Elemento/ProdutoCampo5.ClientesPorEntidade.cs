/*
 * Maps each ProdutoCampo5 to the clients who bought its products. It joins the campo, product,
 * sale line, sale and client collections, then groups the client rows by campo.
 */
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo5 : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Keys are the ProdutoCampo5 instances cast to Entidade. A client appears once per
        /// matching sale line, so two lines of one sale for products of the same campo list that
        /// client twice.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(Boolean todasAsVendas)
        {
            // Every source switches together on todasAsVendas, so all five joins use either the
            // full or the filtered collections. A campo with no matching sale line yields no row
            // and therefore no key.
            return (from ProdutoCampo5 in (todasAsVendas ? _virtualDatabase.TodosProdutosCampos5 : _virtualDatabase.ProdutosCampos5)
                    join produto in (todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos) on ProdutoCampo5.ID equals produto.Campo5ID
                    join vendaProduto in (todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto) on produto.ID equals vendaProduto.ProdutoID
                    join venda in (todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas) on vendaProduto.VendaID equals venda.ID
                    join cliente in (todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes) on venda.ClienteID equals cliente.ID
                    select new { ProdutoCampo5, cliente })

                   // Agrupa pela entidade (ProdutoCampo5) e coleta todos os clientes.
                   .GroupBy(x => x.ProdutoCampo5, x => x.cliente)
                   .Select(g => new { ProdutoCampo5 = g.Key, Clientes = g.Select(x => x) }) // Inclui todos os clientes, incluindo duplicatas.
                   .ToDictionary(x => (Entidade)x.ProdutoCampo5, x => x.Clientes);
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Fixes todasAsVendas to false and leaves the date range to the three-parameter
            // overload.
            return GetClientesPorEntidade(dataInicial, dataFinal, todasAsVendas: false);
        }
    }
}
