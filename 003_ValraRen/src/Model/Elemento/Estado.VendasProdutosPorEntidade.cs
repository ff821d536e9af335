/*
 * Gathers the product-sale lines of each state by chaining inner joins from states through cities,
 * clients and sales down to sale products. It then keeps only sales whose emission date lies in
 * the given range. The flag decides whether every record or only the out-of-period collections of
 * the virtual database feed the joins. The result maps each state, cast to Entidade, to its
 * product lines.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.Model.Elemento;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento
{
    public partial class Estado : IElemento, IElementoFiltro
    {
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // Each of the five sources is chosen the same way, so with todasAsVendas false every
            // join uses only the out-of-period collections.
            IEnumerable<VirtualDatabase.DataModel.Estado> estadosForaPeriodo = todasAsVendas ? _virtualDatabase.TodosEstados : _virtualDatabase.EstadosForaPeriodo;
            IEnumerable<VirtualDatabase.DataModel.Cidade> cidadesForaPeriodo = todasAsVendas ? _virtualDatabase.TodasCidades : _virtualDatabase.CidadesForaPeriodo;
            // These are inner joins, so a city, client or sale with no match is dropped and its
            // products never reach the result.
            var EstadosCidade = estadosForaPeriodo.Join(cidadesForaPeriodo, estado => estado.ID, cidade => cidade.EstadoID, (estado, cidade) => new { estado, cidade });

            IEnumerable<VirtualDatabase.DataModel.Cliente> clientesForaPeriodo = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo;
            var EstadoseCliente = EstadosCidade.Join(clientesForaPeriodo, a => a.cidade.ID, cliente => cliente.CidadeID, (a, cliente) => new {
                a,
                cliente      
            });

            IEnumerable<Venda> vendasForaPeriodo = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo;
            var EstadosClienteVenda = EstadoseCliente.Join(vendasForaPeriodo, x => x.cliente.ID, venda => venda.ClienteID, (x, venda) => new
            {
                x       ,
                venda       
            });

            IEnumerable<VendaProduto> vendasProdutoForaPeriodo = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProdutoForaPeriodo;



            // Both date bounds are inclusive. A state with no product line left after the filter
            // gets no dictionary key, so callers must handle absent states.
            return EstadosClienteVenda.Join(vendasProdutoForaPeriodo, x => x.venda.ID, vendaProduto => vendaProduto.VendaID, (x, vendaProduto) => new
                {
                    x    ,
                    vendaProduto})
                .Where(x => x.x.venda.Emissao >= dataInicial && x.x.venda.Emissao <= dataFinal)
                .Select(x => new { x.x.x.a.estado, x.vendaProduto }).GroupBy(x => x.estado, x => x.vendaProduto).Select(g => new { 
                    Estado = g.Key,
                    VendasProdutos = g.Select(x => x)
                }).ToDictionary(x => x.Estado as VirtualDatabase.DataModel.Entidade, x => x.VendasProdutos);
        }
    }
}
