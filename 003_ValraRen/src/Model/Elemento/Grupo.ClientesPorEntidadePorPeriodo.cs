/*
 * Builds, for a date range, a map from each product group to the clients whose sales include that
 * group's products, by chaining inner joins from groups to products, sale items, sales and
 * clients. The flag picks either every full table or every ForaPeriodo table, so all joins draw
 * from the same choice.
 */
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;
using Database = ValraRen.VirtualDatabase.DataModel.Database;

namespace ValraRen.Model.Elemento
{
    public partial class Grupo : IElemento, IElementoFiltro
	{
		public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
		{
			var gruposSelecionados = (todasAsVendas ? _virtualDatabase.TodosGrupos : _virtualDatabase.GruposForaPeriodo);

			var produtosSelecionados = (todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.ProdutosForaPeriodo);
			
			// These are inner joins, so a group with no products, or no sales in the range, gets
			// no key in the result at all.
			var gruposProdutos = gruposSelecionados.Join(
				produtosSelecionados,
				grupo => grupo.ID,
				produto => produto.GrupoID,
				(grupo, produto) => new { grupo, produto });
			
            var vendasProdutoSelecionadas = (todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo);

            var gruposProdutosVendasProduto = gruposProdutos.Join(
                vendasProdutoSelecionadas,
                a => a.produto.ID,
                vendaProduto => vendaProduto.ProdutoID,
                (a, vendaProduto) => new { a, vendaProduto }
                );

            var vendasSelecionadas = (todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo);

            var gruposProdutosVendasProdutoVendas = gruposProdutosVendasProduto.Join(
                vendasSelecionadas,
                a => a.vendaProduto.VendaID,
                venda => venda.ID,
                (a, venda) => new { a, venda });
            
            var clientesSelecionados = (todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo);

            var clientesPorGrupo = gruposProdutosVendasProdutoVendas
                .Join(clientesSelecionados, 
                    a => a.venda.ClienteID, 
                    cliente => cliente.ID, 
                    (a, cliente) => new { a, cliente })
                .Where(a => a.a.venda.Emissao >= dataInicial && a.a.venda.Emissao <= dataFinal)
                .GroupBy(a => a.a.a.a.grupo, a => a.cliente)
                .Select(g => new {
                    Grupo = g.Key, 
                    Clientes = g.Select(x => x)
                })
                .ToDictionary(x => (Entidade)x.Grupo, x => x.Clientes);

            return clientesPorGrupo;
		}
    }
}
