/*
 * Groups sales and sale items by the state where the buying client lives. Both methods chain inner
 * joins from state to city on EstadoID, city to client on CidadeID, and client to sale on
 * ClienteID. They then group by the state row and return a dictionary keyed by that state. The
 * item variant adds one more join, from sale to item on VendaID, and both read the shared
 * _virtualDatabase.
 */
using ValraRen.Helpers;
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using EstadoModel = ValraRen.VirtualDatabase.DataModel.Estado;

namespace ValraRen.Model.Elemento
{
    public partial class Estado : IElemento, IElementoFiltro
    {
        //INÍCIO: Propriedades
        #region Propriedades

        /// <summary>
        /// Vendas agrupadas por estado
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VendaProduto>> GetVendasProdutosPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            // Because every join is inner, a state gets a key only if at least one item reaches
            // it. For example, state 1 with city 10, client 100 in that city, sale 5 for that
            // client and items 7 and 8 on that sale gives the entry state 1 → [7, 8]. A state with
            // no matching sale gets no key at all.
            return (from b in
                        (from a in
                             (from a in
                                  (from estado in _virtualDatabase.TodosEstados
                                   join cidade in _virtualDatabase.TodasCidades on estado.ID equals cidade.EstadoID
                                   select new { estado, cidade })
                              join cliente in _virtualDatabase.TodosClientes on a.cidade.ID equals cliente.CidadeID
                              select new { a, cliente })
                         join venda in vendas on a.cliente.ID equals venda.ClienteID
                         select new { a, venda })
                    join vendaProduto in vendasProdutos on b.venda.ID equals vendaProduto.VendaID
                    select new { b, vendaProduto }).GroupBy(a => a.b.a.a.estado, a => a.vendaProduto)
                    .Select(g => new { Estado = g.Key, VendasProdutos = g.Select(x => x) })
                    .ToDictionary(x => x.Estado as Entidade, x => x.VendasProdutos);
        }


        #endregion Propriedades
        //INÍCIO: Métodos

        #region Métodos

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            // Sales, cities, states and clients all come through options rather than straight from
            // _virtualDatabase as in the item variant, so the caller's options decide which rows
            // enter the joins below.
            IEnumerable<Venda> vendas = options.GetTabelaVendas(_virtualDatabase);

            var cidades = options.GetTabela<VirtualDatabase.DataModel.Cidade>(_virtualDatabase);

            var estados = options.GetTabela<EstadoModel>(_virtualDatabase);

            var clientes = options.GetTabela<VirtualDatabase.DataModel.Cliente>(_virtualDatabase);

            // Same chain as the item variant without the last join. The grouping key a.a.a.estado
            // walks back through the nested anonymous pairs to the state row.
            return (from a in
                        (from a in
                                (from estado in estados
                                join cidade in cidades on estado.ID equals cidade.EstadoID
                                select new { estado, cidade })
                        join cliente in clientes on a.cidade.ID equals cliente.CidadeID
                        select new { a, cliente })
                    join venda in vendas on a.cliente.ID equals venda.ClienteID
                    select new { a, venda }).GroupBy(a => a.a.a.estado, a => a.venda)
                    .Select(g => new { Estado = g.Key, Vendas = g.Select(x => x) })
                    .ToDictionary(x => x.Estado as Entidade, x => x.Vendas);
        }

        /// <summary>
        /// Passes false as the single argument, so callers without options get whatever that
        /// argument selects.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
        {
            return GetVendasPorEntidade(false);
        }

        #endregion Métodos
        //FIM: Métodos
    }
}
