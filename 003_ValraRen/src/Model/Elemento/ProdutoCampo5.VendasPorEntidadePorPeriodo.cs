/*
 * Groups sales by ProdutoCampo5 by walking ProdutoCampo5 to produto (via Campo5ID), produto to
 * VendaProduto (via ProdutoID), and VendaProduto to Venda (via VendaID), all as inner joins. Each
 * result is keyed by the ProdutoCampo5 cast to Entidade. A ProdutoCampo5 with no matching sale
 * gets no key at all, so it is missing rather than mapped to an empty list.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo5 : IElemento, IElementoFiltro
    {
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas) =>
            (todasAsVendas ? _virtualDatabase.TodosProdutosCampos5 : _virtualDatabase.ProdutosCampos5ForaPeriodo)
                .Join(todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo,
                      ProdutoCampo5 => ProdutoCampo5.ID,
                      produto => produto.Campo5ID,
                      (ProdutoCampo5, produto) => new { ProdutoCampo5, produto })
                .Join(todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo,
                      a => a.produto.ID,
                      vendaProduto => vendaProduto.ProdutoID,
                      (a, vendaProduto) => new { a, vendaProduto })
                .Join(todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo,
                      a => a.vendaProduto.VendaID,
                      venda => venda.ID,
                      (a, venda) => new { a, venda })
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .Select(a => new { ProdutoCampo5 = a.a.a.ProdutoCampo5, Venda = a.venda })
                .GroupBy(a => a.ProdutoCampo5)
                .Select(g => new { ProdutoCampo5 = g.Key, Vendas = g.Select(x => x.Venda) })
                .ToDictionary(x => x.ProdutoCampo5 as Entidade, x => x.Vendas);

        /// <summary>
        /// Joins the same way as the date overload, but only over the sales and sale lines the
        /// caller passes in, with no date filter. Lines whose VendaID matches no given Venda are
        /// dropped.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) =>
            _virtualDatabase.TodosProdutosCampos5
                .Join(_virtualDatabase.TodosProdutos,
                      ProdutoCampo5 => ProdutoCampo5.ID,
                      produto => produto.Campo5ID,
                      (ProdutoCampo5, produto) => new { ProdutoCampo5, produto })
                .Join(vendasProdutos,
                      a => a.produto.ID,
                      vendaProduto => vendaProduto.ProdutoID,
                      (a, vendaProduto) => new { a, vendaProduto })
                .Join(vendas,
                      a => a.vendaProduto.VendaID,
                      venda => venda.ID,
                      (a, venda) => new { a, venda })
                .Select(a => new { ProdutoCampo5 = a.a.a.ProdutoCampo5, Venda = a.venda })
                .GroupBy(a => a.ProdutoCampo5)
                .Select(g => new { ProdutoCampo5 = g.Key, Vendas = g.Select(x => x.Venda) })
                .ToDictionary(x => x.ProdutoCampo5 as Entidade, x => x.Vendas);

        /// <summary>
        /// Delegates to the overload that takes a bool, always passing false.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade() =>
            GetClientesPorEntidade(false);
    }
}
