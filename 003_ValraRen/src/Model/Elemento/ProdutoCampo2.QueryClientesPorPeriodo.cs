/*
 * Pairs each ProdutoCampo2 record with the customers who bought a product linked to it. It chains
 * inner joins from ProdutoCampo2 through Produto, VendaProduto and Venda to Cliente. One overload
 * picks its sources from _virtualDatabase and filters by emission date. The other takes sales and
 * sale lines from the caller and applies no date filter. Both return deferred LINQ queries that
 * run only when enumerated.
 */
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo2:IElemento, IElementoFiltro
    {

        /// <summary>
        /// Yields one pair per matching sale line, so a customer appears once for each line bought.
        /// Records without a match at any join step drop out.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            IEnumerable<ValraRen.VirtualDatabase.DataModel.ProdutoCampo2> produtosCampos2 = !todasAsVendas ? _virtualDatabase.ProdutosCampos2ForaPeriodo : _virtualDatabase.TodosProdutosCampos2;
            IEnumerable<VirtualDatabase.DataModel.Produto> produtos = !todasAsVendas ? _virtualDatabase.ProdutosForaPeriodo : _virtualDatabase.TodosProdutos;
            var produtosCampos2Produtos = produtosCampos2.Join(produtos, ProdutoCampo2 => ProdutoCampo2.ID, produto => produto.Campo2ID, (ProdutoCampo2, produto) => new { ProdutoCampo2, produto });
            IEnumerable<VendaProduto> vendasProduto = !todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto;
            var produtosCampos2ProdutosVendasProduto = produtosCampos2Produtos.Join(vendasProduto, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto });
            IEnumerable<Venda> vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;
            var produtosCampos2ProdutosVendasProdutoVendas = produtosCampos2ProdutosVendasProduto.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda });
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = !todasAsVendas ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;
            var produtosCampos2ProdutosVendasProdutoVendasClientes = produtosCampos2ProdutosVendasProdutoVendas.Join(clientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a.a, a.venda, cliente });
            // Both bounds are inclusive: with dataInicial and dataFinal on the same day, only
            // sales emitted that day remain. The filter runs after all joins.
            var produtosCampos2ProdutosVendasProdutoVendasClientesWhereVendas = produtosCampos2ProdutosVendasProdutoVendasClientes.Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal);
            return produtosCampos2ProdutosVendasProdutoVendasClientesWhereVendas.Select(a => ((Entidade)a.a.a.ProdutoCampo2, a.cliente));
        }
        /// <summary>
        /// Products and customers always come from the ForaPeriodo collections here. Only sales and
        /// sale lines are supplied, and they are used unfiltered.
        /// </summary>
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var produtosCampos2Produtos = _virtualDatabase.ProdutosCampos2ForaPeriodo.Join(_virtualDatabase.ProdutosForaPeriodo, ProdutoCampo2 => ProdutoCampo2.ID, produto => produto.Campo2ID, (ProdutoCampo2, produto) => new { ProdutoCampo2, produto });
            var produtosCampos2ProdutosVendasProduto = produtosCampos2Produtos.Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto });
            var produtosCampos2ProdutosVendasProdutoVendas = produtosCampos2ProdutosVendasProduto.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda });
            var produtosCampos2ProdutosVendasProdutoVendasClientes = produtosCampos2ProdutosVendasProdutoVendas.Join(_virtualDatabase.ClientesForaPeriodo, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a.a, a.venda, cliente });
            // a.a.a reaches back through the nested anonymous objects to the ProdutoCampo2 from
            // the first join.
            return produtosCampos2ProdutosVendasProdutoVendasClientes.Select(a => ((Entidade)a.a.a.ProdutoCampo2, a.cliente));
        }
    }
}
