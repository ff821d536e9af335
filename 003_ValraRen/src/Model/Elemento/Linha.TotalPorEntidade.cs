/*
 * Builds per-entity lookups for product lines by chaining LINQ joins over the shared
 * `_virtualDatabase` collections. One method groups the buyers of each line through products, sale
 * items, sales and clients. The others count how many distinct lines each entity of another filter
 * element sold, on either the filtered data or the full data. Only entities with at least one
 * matching join row appear as keys in the results.
 */
using ValraRen.VirtualDatabase.DataModel;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento
{
    public partial class Linha : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Joins lines to products, the given sale items, the given sales and clients, then groups
        /// clients by line, with each line cast to `Entidade` as the key. Clients are not
        /// de-duplicated, so a client with three matching sale items of one line appears three
        /// times in that line's sequence.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            return _virtualDatabase.LinhasForaPeriodo
                .Join(
                    _virtualDatabase.ProdutosForaPeriodo,
                    linha => linha.ID,
                    produto => produto.LinhaID,
                    (linha, produto) => new
                    {
                        linha,
                        produto
                    }
                )
                .Join(
                    vendasProdutos,
                    a => a.produto.ID,
                    vendaProduto => vendaProduto.ProdutoID,
                    (a, vendaProduto) => new
                    {
                        a,
                        vendaProduto
                    }
                )
                .Join(
                    vendas,
                    a => a.vendaProduto.VendaID,
                    venda => venda.ID,
                    (a, venda) => new
                    {
                        a,
                        venda
                    }
                )
                .Join(
                    _virtualDatabase.ClientesForaPeriodo,
                    a => a.venda.ClienteID,
                    cliente => cliente.ID,
                    (a, cliente) => new
                    {
                        a,
                        cliente
                    }
                )
                .GroupBy(a => a.a.a.a.linha, a => a.cliente)
                .Select(g => new
                {
                    Linha = g.Key,
                    Clientes = g.Select(x => x)
                })
                .ToDictionary(x => (Entidade)x.Linha, x => x.Clientes);
        }
        /// <summary>
        /// Uses the filtered collections by passing false for `todasAsVendas`.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            return GetTotalPorEntidade(elemento, false);
        }
        /// <summary>
        /// Keys come from `Item1` of each tuple from `elemento.GetQueryVendasProdutos`, matched on
        /// `Item2.ProdutoID`. Values are boxed distinct line counts. For example, an entity that
        /// sold products P1 and P2 of line L1 and P3 of line L2 gets 2.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
        {
            // The same flag picks both the line and product sets and the sales query, so all three
            // come from one scope.
            IEnumerable<ValraRen.VirtualDatabase.DataModel.Linha> linhas = todasAsVendas ? _virtualDatabase.TodasLinhas : _virtualDatabase.Linhas;
            IEnumerable<VirtualDatabase.DataModel.Produto> produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;

            return linhas
                .Join(
                    produtos,
                    linha => linha.ID,
                    produto => produto.LinhaID,
                    (linha, produto) => new
                    {
                        linha,
                        produto
                    }
                )
                .Join(
                    elemento.GetQueryVendasProdutos(todasAsVendas),
                    a => a.produto.ID,
                    entidade => entidade.Item2.ProdutoID,
                    (a, entidade) => new
                    {
                        a,
                        entidade
                    }
                )
                .GroupBy(a => a.entidade.Item1, a => a.a.linha)
                .Select(g => new
                {
                    Elemento = g.Key,
                    Linhas = g.Select(x => x.ID).Distinct().Count()
                })
                .ToDictionary(x => x.Elemento, x => (object)x.Linhas);
        }
        /// <summary>
        /// Forwards the date range with `todasAsVendas` set to false.
        /// </summary>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, System.DateOnly dataInicial, System.DateOnly dataFinal)
        {
            return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
        }
    }
}
