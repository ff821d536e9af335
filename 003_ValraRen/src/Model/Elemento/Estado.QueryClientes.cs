using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class Estado : IElemento, IElementoFiltro
{
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        // The final selector reaches the state through the nested tuples ((estado, cidade),
        // cliente), then venda. Each matching VendaProduto yields one row, so a state whose
        // clients have three items in vendasProdutos appears three times.
        var query = (from estado in _virtualDatabase.EstadosForaPeriodo
                     join cidade in _virtualDatabase.CidadesForaPeriodo
                     on estado.ID equals cidade.EstadoID
                     select (estado, cidade))
              .Join(_virtualDatabase.ClientesForaPeriodo,
                   a => a.cidade.ID,
                   cliente => cliente.CidadeID,
                   (a, cliente) => (a, cliente))
              .Join(vendas,
                    a => a.cliente.ID,
                    venda => venda.ClienteID,
                    (a, venda) => (a, venda))
              .Join(vendasProdutos,
                    a => a.venda.ID,
                    vendaProduto => vendaProduto.VendaID,
                    (a, vendaProduto) => (a.Item1.Item1.estado as Entidade, vendaProduto));

        // Nothing runs here: the query is enumerated against the current source collections each
        // time the caller iterates it.
        return query;
    }

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
    {
        return GetQueryClientes(false);
    }

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(bool todasAsVendas)
    {
        var query = (from estado in todasAsVendas ? _virtualDatabase.TodosEstados : _virtualDatabase.Estados
                     join cidade in todasAsVendas ? _virtualDatabase.TodasCidades : _virtualDatabase.Cidades
                     on estado.ID equals cidade.EstadoID
                     select (estado, cidade))
              .Join(todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes,
                   a => a.cidade.ID,
                   cliente => cliente.CidadeID,
                   (a, cliente) => ((Entidade)a.estado, cliente));

        return query;
    }

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal)
    {
        return GetQueryClientes(dataInicial, dataFinal, false);
    }

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        // Both bounds are inclusive, so sales issued on dataInicial or dataFinal count. Distinct
        // keeps a client with five sales in the range to a single row after the join. ToArray
        // fixes the ID set at call time, while the query below stays deferred.
        var clientes = (todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo)
            .Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal)
            .Select(x => x.ClienteID)
            .Distinct().ToArray();

        var query = (from estado in todasAsVendas ? _virtualDatabase.TodosEstados : _virtualDatabase.EstadosForaPeriodo
                     join cidade in todasAsVendas ? _virtualDatabase.TodasCidades : _virtualDatabase.CidadesForaPeriodo
                     on estado.ID equals cidade.EstadoID
                     select (estado, cidade))
              .Join(todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.ClientesForaPeriodo,
                   a => a.cidade.ID,
                   cliente => cliente.CidadeID,
                   (a, cliente) => (a, cliente))
              .Join(clientes,
                    a => a.cliente.ID,
                    clienteID => clienteID,
                    (a, clienteID) => ((Entidade)a.a.estado, a.cliente));

        return query;
    }

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        // Only clients with at least one sale in vendas are kept, once each however many sales
        // they have.
        var clientes = vendas
            .Select(x => x.ClienteID)
            .Distinct().ToArray();

        var query = (from estado in _virtualDatabase.EstadosForaPeriodo
                     join cidade in _virtualDatabase.CidadesForaPeriodo
                     on estado.ID equals cidade.EstadoID
                     select (estado, cidade))
              .Join(_virtualDatabase.ClientesForaPeriodo,
                   a => a.cidade.ID,
                   cliente => cliente.CidadeID,
                   (a, cliente) => (a, cliente))
              .Join(clientes,
                    a => a.cliente.ID,
                    clienteID => clienteID,
                    (a, clienteID) => ((Entidade)a.a.estado, a.cliente));

        return query;
    }
}
