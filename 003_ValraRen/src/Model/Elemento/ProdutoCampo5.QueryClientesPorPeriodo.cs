/*
 * Pairs each Campo5 record with the clients who bought a product carrying it, as an (Entidade,
 * Cliente) sequence. Both overloads chain the same inner joins: Campo5 to Produto by Campo5ID, to
 * VendaProduto by ProdutoID, to Venda by VendaID, and to Cliente by ClienteID. The first overload
 * reads every table from _virtualDatabase and filters by issue date. The second takes sales and
 * sale lines from the caller.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento {
    public partial class ProdutoCampo5 : IElemento, IElementoFiltro {
        /// <summary>
        /// todasAsVendas picks, for each table, either the full set or the ForaPeriodo set. The
        /// date filter runs after all joins, and both bounds are inclusive, so a sale issued on
        /// dataFinal is kept.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, Boolean todasAsVendas) {
            var ProdutoCampo5 = todasAsVendas
                ? _virtualDatabase.TodosProdutosCampos5
                : _virtualDatabase.ProdutosCampos5ForaPeriodo;
            var produtos = todasAsVendas
                ? _virtualDatabase.TodosProdutos
                : _virtualDatabase.ProdutosForaPeriodo;
            // These are inner joins, so a Campo5 with no product, sale line, sale or client is
            // dropped. One with three matching sale lines yields three rows, which means duplicate
            // pairs are possible.
            var join_Produto_Campo5 = ProdutoCampo5.Join(produtos,
                ProdutoCampo5 => ProdutoCampo5.ID,
                produto => produto.Campo5ID,
                (ProdutoCampo5, produto) => new { ProdutoCampo5, produto });
            var vendasProduto = todasAsVendas
                ? _virtualDatabase.TodasVendasProduto
                : _virtualDatabase.VendasProdutoForaPeriodo;
            var join_ProdutoCampo5_Produto_VendaProduto = join_Produto_Campo5.Join(vendasProduto,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto });
            var vendas = todasAsVendas
                ? _virtualDatabase.TodasVendas
                : _virtualDatabase.VendasForaPeriodo;
            var join_ProdutoCampo5_Produto_VendaProduto_Venda = join_ProdutoCampo5_Produto_VendaProduto.Join(vendas,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new { a, venda });
            var clientes = todasAsVendas
                ? _virtualDatabase.TodosClientes
                : _virtualDatabase.ClientesForaPeriodo;
            // The chained anonymous types nest, so a.a.a.a reaches back to the Campo5 record of
            // the first join.
            return join_ProdutoCampo5_Produto_VendaProduto_Venda.Join(clientes,
                a => a.venda.ClienteID,
                cliente => cliente.ID,
                (a, cliente) => new { a, cliente })
                .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
                .Select(a => (Elemento: (Entidade)a.a.a.a.ProdutoCampo5, a.cliente));
        }
        /// <summary>
        /// Products, Campo5 records and clients always come from the ForaPeriodo sets, and no date
        /// filter is applied. Any restriction must already be present in the vendas and
        /// vendasProdutos passed in.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos) {
            var join_Produto_Campo5 = _virtualDatabase.ProdutosCampos5ForaPeriodo.Join(_virtualDatabase.ProdutosForaPeriodo,
                ProdutoCampo5 => ProdutoCampo5.ID,
                produto => produto.Campo5ID,
                (ProdutoCampo5, produto) => new { ProdutoCampo5, produto });
            var join_ProdutoCampo5_Produto_VendaProduto = join_Produto_Campo5.Join(vendasProdutos,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto });
            var join_ProdutoCampo5_Produto_VendaProduto_Venda = join_ProdutoCampo5_Produto_VendaProduto.Join(vendas,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new { a, venda });
            // Here the nesting is one level shallower than in the first overload, because the
            // client join projects the tuple directly.
            return join_ProdutoCampo5_Produto_VendaProduto_Venda.Join(_virtualDatabase.ClientesForaPeriodo,
                a => a.venda.ClienteID,
                cliente => cliente.ID,
                (a, cliente) => ((Entidade)a.a.a.ProdutoCampo5, cliente));
        }
    }
}
