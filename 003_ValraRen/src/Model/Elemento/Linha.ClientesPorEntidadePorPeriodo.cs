/*
 * Collects, for each product line, the customers who bought from it within a date window, as part
 * of the Linha element class. The method chains inner joins from lines through products, sale
 * items and sales to customers. It then filters on the sale issue date and groups the customers
 * under each line. One flag switches every source between the full collections and the ForaPeriodo
 * ones.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class Linha : IElemento, IElementoFiltro
    {
        public Dictionary<ValraRen.VirtualDatabase.DataModel.Entidade, IEnumerable<ValraRen.VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // When todasAsVendas is false, all four sources switch together to the ForaPeriodo
            // collections, so the joins never mix the two families.
            IEnumerable<ValraRen.VirtualDatabase.DataModel.Linha> linhas = todasAsVendas ? _virtualDatabase.TodasLinhas : _virtualDatabase.LinhasForaPeriodo;
            IEnumerable<ValraRen.VirtualDatabase.DataModel.Produto> produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo;

            // These are inner joins, so a line with no matching product, sale item, sale or
            // customer is dropped and never becomes a key.
            var linhasEProdutos = linhas.Join(
                produtos,
                linha => linha.ID,
                produto => produto.LinhaID,
                (linha, produto) => new { linha, produto });

            IEnumerable<ValraRen.VirtualDatabase.DataModel.VendaProduto> vendasProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;

            var linhasProdutosEVendasProduto = linhasEProdutos.Join(
                vendasProduto,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto });

            IEnumerable<ValraRen.VirtualDatabase.DataModel.Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;

            var linhasProdutosVendaProdutoEVendas = linhasProdutosEVendasProduto.Join(
                vendas,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new { a, venda });

            IEnumerable<ValraRen.VirtualDatabase.DataModel.Cliente> clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;

            var joinedData = linhasProdutosVendaProdutoEVendas.Join(
                clientes,
                a => a.venda.ClienteID,
                cliente => cliente.ID,
                (a, cliente) => new { a, cliente })
                .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal);

            // Customers are not deduplicated: two matching sale items in one sale list that
            // customer twice under the line.
            return joinedData
                .GroupBy(a => a.a.a.a.linha, a => a.cliente)
                .Select(g => new { Linha = g.Key, Clientes = g.Select(x => x) })
                .ToDictionary(x => x.Linha as ValraRen.VirtualDatabase.DataModel.Entidade, x => x.Clientes);
        }
    }
}
