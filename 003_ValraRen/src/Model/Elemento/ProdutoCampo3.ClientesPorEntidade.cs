using Microsoft.Web.WebView2.Wpf;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers;

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo3 : IElemento, IElementoFiltro
    {
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
        {
            // The same flag picks all four collection pairs below, so every join runs over one
            // consistent source.
            var produtosCampos3 = !todasAsVendas ? _virtualDatabase.ProdutosCampos3 : _virtualDatabase.TodosProdutosCampos3;
            var produtos = !todasAsVendas ? _virtualDatabase.Produtos : _virtualDatabase.TodosProdutos;
            // Inner join, so fields with no linked product (and later, no sale) are absent from
            // the result.
            var produtosComProdutosCampos3 = from ProdutoCampo3 in produtosCampos3
                                             join produto in produtos on ProdutoCampo3.ID equals produto.Campo3ID
                                             select new { ProdutoCampo3, produto };

            var vendaProdutos = !todasAsVendas ? _virtualDatabase.VendasProduto : _virtualDatabase.TodasVendasProduto;
            var vendaProdutosComProdutosCampos3 = from a in produtosComProdutosCampos3
                                                  join vendaProduto in vendaProdutos on a.produto.ID equals vendaProduto.ProdutoID
                                                  select new { a, vendaProduto };

            var vendas = !todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas;
            var vendasComProdutosCampos3 = from a in vendaProdutosComProdutosCampos3
                                                  join venda in vendas on a.vendaProduto.VendaID equals venda.ID
                                                  select new { a, venda };

            var clientes = !todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;
            var clientesComProdutosCampos3 = from a in vendasComProdutosCampos3
                            join cliente in clientes on a.venda.ClienteID equals cliente.ID
                            select new { a, cliente };

            // Clients are not deduplicated: a client with two sale lines for the same field
            // appears twice in that field's list.
            return clientesComProdutosCampos3
                .GroupBy(a => a.a.a.a.ProdutoCampo3, a => a.cliente)
                .Select(g => new
                {
                    ProdutoCampo3 = g.Key,
                    Clientes = g.Select(x => x)
                })
                .ToDictionary(x => (Entidade)x.ProdutoCampo3, x => x.Clientes);

        }
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Passes false as the third argument.
            return GetClientesPorEntidade(dataInicial, dataFinal, false);
        }
    }
}
