using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento
{
    /// <summary>
    /// Representa um estado ao qual um Cliente pertence.
    /// </summary>
    public partial class Estado : IElemento, IElementoFiltro
    {
        /// <summary>
        /// Associa cada Estado a uma coleção de Clientes que pertencem ao Estado e que
        /// efetuaram compras em determinado período.
        /// </summary>
        /// <param name="dataInicial">Período inicial.</param>
        /// <param name="dataFinal">Período final.</param>
        /// <param name="todasAsVendas">Se for false, considera apenas os dados fora do período na
        ///     determinação dos estados e clientes a serem retornados. Se for true, considera todas as compras existentes
        ///     na determinação dos estados e clientes a serem retornados.</param>
        /// <returns>Dicionário que associa cada Estado a uma coleção de Clientes que compraram entre dataInicial e
        ///     dataFinal.
        /// </returns>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
        {
            // The same flag picks every source table (states, cities, customers, sales), so all
            // the joins read from one consistent set.
            var estados = todasAsVendas ? _virtualDatabase.TodosEstados: _virtualDatabase.EstadosForaPeriodo;

            var estadosCidades = estados
                .Join(
                    todasAsVendas ? _virtualDatabase.TodasCidades : _virtualDatabase.CidadesForaPeriodo,
                    estado => estado.ID,
                    cidade => cidade.EstadoID,
                    (estado, cidade) => new {estado, cidade});

            var estadosCidadesClientes = estadosCidades
                .Join(
                    todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo,
                    a => a.cidade.ID,
                    cliente => cliente.CidadeID,
                    (a, cliente) => new {a, cliente});

            // Inner joins drop customers without sales, cities without customers and states
            // without cities.
            var estadosCidadesClientesVendas = estadosCidadesClientes
                .Join(
                    todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new {a, venda})
                .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                .GroupBy(a => a.a.a.estado, a => a.a.cliente);

            // Only states with at least one matching sale become keys, so states with no sales in
            // the range are absent rather than mapped to an empty collection.
            return estadosCidadesClientesVendas
                .Select(g => new { Estado = g.Key, Clientes = g.GroupBy(x => x.ID).Select(x => x.First()) })
                .ToDictionary(x => (Entidade)x.Estado, x=> x.Clientes);
        }
        /// <summary>
        /// Groups the supplied sales by state through the city and customer tables, without any
        /// date filter. The vendasProdutos argument is not read here.
        /// </summary>
        public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
        {
            var estadosCidades = _virtualDatabase.EstadosForaPeriodo
                .Join(
                    _virtualDatabase.CidadesForaPeriodo,
                    estado => estado.ID,
                    cidade => cidade.EstadoID,
                    (estado, cidade) => new {estado, cidade});

            var estadosCidadesClientes = estadosCidades
                .Join(
                    _virtualDatabase.ClientesForaPeriodo,
                    a => a.cidade.ID,
                    cliente => cliente.CidadeID,
                    (a, cliente) => new {a, cliente});

            var estadosCidadesClientesVendas = estadosCidadesClientes
                .Join(
                    vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => new {a, venda})
                .GroupBy(a => a.a.a.estado, a => a.a.cliente);

            return estadosCidadesClientesVendas
                .Select(g => new { Estado = g.Key, Clientes = g.GroupBy(x => x.ID).Select(x => x.First()) })
                .ToDictionary(x => (Entidade)x.Estado, x => x.Clientes);
        }
        /// <summary>
        /// Retorna dicionário que associa cada estado existente na coleção Vendas a um decimal que é a
        /// soma dos preços das vendas efetuadas pelo Estado.
        /// </summary>
        /// <param name="elemento">Cliente ou Fornecedor. Usado para filtrar o resultado.</param>
        /// <returns>Dicionário que associa um estado que possua ao menos uma venda efetuada por Cliente e Fornecedor a um decimal que representa o preço total
        /// de suas vendas.
        /// </returns>
        public Dictionary<Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento)
        {
            // Delegates with false, which is the same choice as the todasAsVendas flag of the
            // method above.
            return GetTotalPorEntidade(elemento, false);
        }

    }
}
