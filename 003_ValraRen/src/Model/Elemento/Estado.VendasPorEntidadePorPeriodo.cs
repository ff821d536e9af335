/*
 * Builds a map from each state to its sales by inner-joining states to cities, cities to clients
 * and clients to sales, then grouping the sales under their state. The boolean picks between the
 * database's default collections and its full ones. The date overloads keep only sales whose
 * Emissao falls within the inclusive range, and the two-argument form always passes false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;
using ClosedXML.Excel;

namespace ValraRen.Model.Elemento
{
    public partial class Estado : IElemento, IElementoFiltro
    {
        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(bool todasAsVendas)
        {
            // Inner joins drop any state, city or client with no match, so a state with no sales
            // never becomes a key.
            var estados = !todasAsVendas ? _virtualDatabase.Estados : _virtualDatabase.TodosEstados;
            var cidades = !todasAsVendas ? _virtualDatabase.Cidades : _virtualDatabase.TodasCidades;
            var clientes = !todasAsVendas ? _virtualDatabase.Clientes : _virtualDatabase.TodosClientes;
            var vendas = !todasAsVendas ? _virtualDatabase.Vendas : _virtualDatabase.TodasVendas;

            // For example, state ID 1, city 10 with EstadoID 1, client 100 with CidadeID 10, and a
            // sale with ClienteID 100 ends up under state 1.
            var vendasPerCities = estados
                .Join(
                    cidades,
                    estado => estado.ID,
                    cidade => cidade.EstadoID,
                    (estado, cidade) => (estado, cidade)
                );

            var vendasPerClient = vendasPerCities
                .Join(
                    clientes,
                    a => a.cidade.ID,
                    cliente => cliente.CidadeID,
                    (a, cliente) => (a, cliente)
                );

            // Tuples nest at each join, so a.a.a.estado reaches through (sale pair) to (client
            // pair) to (state, city).
            var vendasGrouped = vendasPerClient
                .Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => (a, venda)
                )
                .GroupBy(
                    a => a.a.a.estado,
                    a => a.venda
                );

            var estadosComVendas = vendasGrouped
                .Select(g => new { Estado = g.Key, Vendas = g.Select(x => x) });

            // GroupBy yields one group per distinct state, so ToDictionary gets no duplicate keys.
            return estadosComVendas
                .ToDictionary(
                    x => (Entidade) x.Estado,
                    x => x.Vendas
                );
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal)
        {
            return GetVendasPorEntidade(dataInicial, dataFinal, false);
        }

        public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            var estados = !todasAsVendas ? _virtualDatabase.EstadosForaPeriodo : _virtualDatabase.TodosEstados;
            var cidades = !todasAsVendas ? _virtualDatabase.CidadesForaPeriodo : _virtualDatabase.TodasCidades;
            var clientes = !todasAsVendas ? _virtualDatabase.ClientesForaPeriodo : _virtualDatabase.TodosClientes;
            var vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;

            var vendasPerCities = estados
                .Join(
                    cidades,
                    estado => estado.ID,
                    cidade => cidade.EstadoID,
                    (estado, cidade) => (estado, cidade)
                );

            var vendasPerClient = vendasPerCities
                .Join(
                    clientes,
                    a => a.cidade.ID,
                    cliente => cliente.CidadeID,
                    (a, cliente) => (a, cliente)
                );

            var vendasGrouped = vendasPerClient
                .Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => (a, venda)
                )
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(
                    a => a.a.a.estado,
                    a => a.venda
                );

            var estadosComVendas = vendasGrouped
                .Select(g => new { Estado = g.Key, Vendas = g.Select(x => x) });

            return estadosComVendas
                .ToDictionary(
                    x => (Entidade)x.Estado,
                    x => x.Vendas
                );
        }
    }
}
