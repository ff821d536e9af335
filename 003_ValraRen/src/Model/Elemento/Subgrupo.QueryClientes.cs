/*
 * Lists each distinct pairing of a subgroup and a client who bought one of its products, walking
 * subgroup to product to sale line to sale to client through inner joins on the virtual database.
 * The flag picks either the full collections or the default ones, and it applies to every join
 * step.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento {
    public partial class Subgrupo : IElemento, IElementoFiltro {
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas) {
            // All four source choices switch on the same flag, so every join reads from the same
            // side.
            var Subgrupos = todasAsVendas ? _virtualDatabase.TodosSubgrupos : _virtualDatabase.Subgrupos;
            var Produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;
            var subgruposProdutos = Subgrupos.Join(Produtos, subgrupo => subgrupo.ID, produto => produto.SubgrupoID, (subgrupo, produto) => new { subgrupo, produto });

            var VendasProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;
            // Inner joins drop subgroups without products and products without sale lines, and
            // they give one row for each sale line.
            var subgruposProdutosVendas = subgruposProdutos.Join(VendasProduto, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a, vendaProduto });

            var Vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;
            var subgruposProdutosVendasVendas = subgruposProdutosVendas.Join(Vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a, venda });

            var Clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;
            return subgruposProdutosVendasVendas
                .Join(Clientes, a => a.venda.ClienteID, cliente => cliente.ID, (a, cliente) => new { a, cliente })
                .GroupBy(a => new { a.a.a.a.subgrupo, a.cliente }, a => a.a.venda)
                .Select(g => ((Entidade)g.Key.subgrupo, g.Key.cliente));
        }
        public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal) {
            // Passes false as the extra third argument of the date-range overload.
            return GetQueryClientes(dataInicial, dataFinal, false);
        }
    }
}
