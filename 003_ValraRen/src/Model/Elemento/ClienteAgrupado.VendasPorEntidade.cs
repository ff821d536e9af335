/*
 * Groups a client's sales by the start of their CNPJ, so that branches sharing that prefix become
 * one ClienteFilial entity mapped to all of their sales. The overloads differ only in where the
 * client and sale tables come from.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;
namespace ValraRen.Model.Elemento
{
    public partial class ClienteAgrupado : IElemento, IElementoFiltro
    {
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(ConsultaBancoOptions options)
        {
            var clientes = options.GetTabela<VirtualDatabase.DataModel.Cliente>(_virtualDatabase);
            var vendas = options.GetTabelaVendas(_virtualDatabase);
            // The inner join drops clients with no sales. Example: clients 1 and 2 share a
            // CnpjInicio and have three sales between them, giving one key with two distinct (ID,
            // Nome) pairs and three sales. The name is taken from the group's first joined row.
            return clientes
                .Join(vendas, cliente => cliente.ID, venda => venda.ClienteID, (cliente, venda) => new { cliente, venda })
                .GroupBy(a => a.cliente.CnpjInicio)
                .Select(g => new { g, clientesIDs = g.Select(cliente => (cliente.cliente.ID, cliente.cliente.Nome)).Distinct().ToArray() })
                .Select(a => new
                {
                    ClienteAgrupado = new ClienteFilial(a.clientesIDs, a.g.First().cliente.Nome, a.g.Key, a.clientesIDs.Length),
                    vendas = a.g.Select(x => x.venda)
                })
                .ToDictionary(x => (Entidade)x.ClienteAgrupado, x => x.vendas);
        }
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade()
        {
            // Defaults to the false table selection.
            return GetVendasPorEntidade(false);
        }
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
        {
            var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;
            var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;
            return clientes
                .Join(vendas, cliente => cliente.ID, venda => venda.ClienteID, (cliente, venda) => new { cliente, venda })
                .GroupBy(a => a.cliente.CnpjInicio)
                .Select(g => new { g, clientesIDs = g.Select(cliente => (cliente.cliente.ID, cliente.cliente.Nome)).Distinct().ToArray() })
                .Select(a => new
                {
                    ClienteAgrupado = new ClienteFilial(a.clientesIDs, a.g.First().cliente.Nome, a.g.Key, a.clientesIDs.Length),
                    vendas = a.g.Select(x => x.venda)
                })
                .ToDictionary(x => (Entidade)x.ClienteAgrupado, x => x.vendas);
        }
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            // Passes false as the third argument.
            return GetVendasPorEntidade(dataInicial, dataFinal, false);
        }
    }
}
