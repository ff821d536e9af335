/*
 * Builds, for the Subgrupo element, a map from each data-model subgroup to the clients who bought
 * its products. The bool overload joins subgroups through products, sale lines and sales to
 * clients, then groups the clients by subgroup. The date overload passes its range to another
 * overload.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class Subgrupo : IElemento, IElementoFiltro
    {
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
        {
            IEnumerable<ValraRen.VirtualDatabase.DataModel.Subgrupo> subgrupos =
                todasAsVendas ? _virtualDatabase.TodosSubgrupos : _virtualDatabase.Subgrupos;
            IEnumerable<VirtualDatabase.DataModel.Produto> produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;
            IEnumerable<VendaProduto> vendasProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;
            IEnumerable<Venda> vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;
            IEnumerable<VirtualDatabase.DataModel.Cliente> clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;

            // These are inner joins, so a subgroup with no matching product, sale line, sale or
            // client gets no key. A client is repeated once per matching sale line: two lines of
            // one product in one sale yield that client twice.
            return subgrupos
                .Join(produtos, subgrupo => subgrupo.ID, produto => produto.SubgrupoID,
                    (subgrupo, produto) => new { subgrupo, produto })
                .Join(vendasProduto, a => a.produto.ID, (VendaProduto vendaProduto) => vendaProduto.ProdutoID,
                    (a, vendaProduto) => new { a, vendaProduto })
                .Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda })
                .Join(clientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
                .Select(a => new
                {
                    Subgrupo = a.a.a.a.subgrupo,
                    Cliente = a.cliente
                })
                .GroupBy(g => g.Subgrupo, g => g.Cliente)
                .Select(g => new
                {
                    Subgrupo = g.Key,
                    Clientes = g.Select(x => x)
                }).ToDictionary(x => (Entidade)x.Subgrupo, x => x.Clientes);
        }

        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Passes false as the third argument.
            return GetClientesPorEntidade(dataInicial, dataFinal, false);
        }
    }
}
