/*
 * Counts and groups sales data by product Campo3 record. Both query methods chain Campo3 records
 * to products by Campo3ID, then to sale lines by ProductID. GetClientesPorEntidade follows the
 * chain on to sales and clients to list each Campo3 record's buyers. GetTotalPorEntidade turns it
 * around to count, for each entity supplied by the filter element, how many distinct Campo3
 * records it sold.
 */
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo3 : IElemento, IElementoFiltro
    {
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(
            IEnumerable<Venda> vendas,
            IEnumerable<VendaProduto> vendasProdutos
        )
        {
            // Inner joins drop any Campo3 record without a matching sale line, sale and client, so
            // only records with at least one buyer become keys. A client repeats once per matching
            // sale line, with no deduplication.
            return
                (
                    from produtoCampo3 in _virtualDatabase.ProdutosCampos3ForaPeriodo
                    join produto in _virtualDatabase.ProdutosForaPeriodo
                        on produtoCampo3.ID equals produto.Campo3ID
                    join vendaProduto in vendasProdutos
                        on produto.ID equals vendaProduto.ProdutoID
                    join venda in vendas
                        on vendaProduto.VendaID equals venda.ID
                    join cliente in _virtualDatabase.ClientesForaPeriodo
                        on venda.ClienteID equals cliente.ID
                    select new
                    {
                        ProdutoCampo3 = produtoCampo3,
                        Cliente = cliente,
                    }
                ).GroupBy(x => x.ProdutoCampo3, x => x.Cliente)
                 .Select(g => new { ProdutoCampo3 = g.Key, Clientes = g.Select(x => x) })
                 .ToDictionary(x => (Entidade) x.ProdutoCampo3, x => x.Clientes);
        }

        /// <summary>
        /// Passes false, so only the default product and Campo3 collections are used.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }

        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            IEnumerable<ValraRen.VirtualDatabase.DataModel.ProdutoCampo3> produtosCampos3 = todasAsVendas
                ? _virtualDatabase.TodosProdutosCampos3
                : _virtualDatabase.ProdutosCampos3;
            
            IEnumerable<VirtualDatabase.DataModel.Produto> produtos = todasAsVendas
                ? _virtualDatabase.TodosProdutos
                : _virtualDatabase.Produtos;

            // Each item from GetQueryVendasProdutos pairs an entity (Item1) with a sale line
            // (Item2). For example, if an entity sold P1 and P2, both with Campo3ID 7, and P3 with
            // Campo3ID 9, the distinct ID count gives 2. The count is boxed as object.
            return
                (
                    from produtoCampo3 in produtosCampos3
                    join produto in produtos
                        on produtoCampo3.ID equals produto.Campo3ID
                    join entidade in elemento.GetQueryVendasProdutos(todasAsVendas)
                        on produto.ID equals entidade.Item2.ProdutoID
                    select new
                    {
                        Entidade = entidade.Item1,
                        ProdutoCampo3 = produtoCampo3,
                    }
                ).GroupBy(x => x.Entidade, x => x.ProdutoCampo3)
                 .Select(g => new
                 {
                     Elemento = g.Key,
                     ProdutosCampos3 = g
                        .Select(x => x.ID)
                        .Distinct()
                        .Count()
                 })
                 .ToDictionary(x => x.Elemento, x => (object) x.ProdutosCampos3);
        }

        /// <summary>
        /// Passes false as the last argument.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }
    }
}
