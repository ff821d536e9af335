/*
 * Groups the clients from sales dated within a given range by the ProdutoCampo2 of the products
 * they bought. Every source comes either from the full virtual database or from its out-of-period
 * collections.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.Helpers;
using ValraRen.VirtualDatabase;
using ValraRen.VirtualDatabase.DataModel;
#nullable disable

namespace ValraRen.Model.Elemento
{
    public partial class ProdutoCampo2 : IElemento, IElementoFiltro
    {
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // The flag picks each of the five sources the same way, so the joins never mix full
            // and out-of-period data.
            var produtosCampos2 = todasAsVendas ? _virtualDatabase.TodosProdutosCampos2 : _virtualDatabase.ProdutosCampos2ForaPeriodo;
            var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;
            var produtosCampos2Produtos = from ProdutoCampo2 in produtosCampos2 join produto in produtos on ProdutoCampo2.ID equals produto.Campo2ID select new { ProdutoCampo2, produto };
            var vendasProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;
            // Each join keeps one row per matching sale line, so a client who buys two products of
            // the same ProdutoCampo2 appears twice in its group.
            var join1 = from a in produtosCampos2Produtos join vendaProduto in vendasProduto on a.produto.ID equals vendaProduto.ProdutoID select new { a, vendaProduto };
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            var join2 = from a in join1 join venda in vendas on a.vendaProduto.VendaID equals venda.ID select new { a, venda };
            var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;
            // Both dates are inclusive. A ProdutoCampo2 with no matching sale gets no key in the
            // returned dictionary.
            var output = from a in join2 join cliente in clientes on a.venda.ClienteID equals cliente.ID where a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal group cliente by a.a.a.ProdutoCampo2;
            var result = output.Select(g => new { ProdutoCampo2 = g.Key, Clientes = g.Select(x => x) });

            return result.ToDictionary(k => (Entidade)k.ProdutoCampo2, k => k.Clientes);
        }
    }
}
