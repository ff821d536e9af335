using ValraRen.VirtualDatabase.DataModel;
using System.Collections.Generic;
using System.Linq;
using System;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo5: IElemento, IElementoFiltro
    {

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
        {
            IEnumerable<ValraRen.VirtualDatabase.DataModel.ProdutoCampo5> produtosCampos5 = !todasAsVendas ? _virtualDatabase.ProdutosCampos5 : _virtualDatabase.TodosProdutosCampos5;
            IEnumerable<VirtualDatabase.DataModel.Produto> produtos = !todasAsVendas ? _virtualDatabase.Produtos : _virtualDatabase.TodosProdutos;

            // Join is an inner join, so a product whose Campo5ID matches no ProdutoCampo5 is
            // dropped here.
            var produtosComProdutosCampos5 = produtosCampos5.Join(produtos, produtoCampo5 => produtoCampo5.ID, produto => produto.Campo5ID, (produtoCampo5, produto) => new { produtoCampo5, produto });

            IEnumerable<VendaProduto> vendasProduto = !todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;

            var produtosComProdutosCampos5ComVendaProduto = produtosComProdutosCampos5.Join(vendasProduto, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto });

            IEnumerable<Venda> vendas = !todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = !todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;

            // Each join adds rows: one customer buying the same product in two sales gives two
            // rows.
            var clientesComVendasComProdutosCampo5 = produtosComProdutosCampos5ComVendaProduto.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda }).Join(clientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente });

            // Grouping on (produtoCampo5, cliente) folds those two rows into one pair, and the
            // grouped sales are discarded.
            return clientesComVendasComProdutosCampo5.GroupBy(a => new { a.a.a.a.produtoCampo5, a.cliente }, a => a.a.venda).Select(g => ((Entidade)g.Key.produtoCampo5, g.Key.cliente));
        }

        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Delegates to the overload that takes a bool, always passing false.
            return GetQueryClientes(dataInicial, dataFinal, false);
        }
    }
}
