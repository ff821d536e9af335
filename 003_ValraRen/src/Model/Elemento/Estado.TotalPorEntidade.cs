/*
 * Counts, for each entity the filter element yields, how many distinct states its clients are
 * located in, using the virtual database collections. Each GetTotalPorEntidade overload joins
 * states to cities by state ID, then cities to the element's client query by city ID, groups the
 * rows by the entity in the tuple's first item and counts distinct state IDs per group. The
 * overloads differ only in which state, city and sale collections feed those joins, and the
 * date-range overload also requires a sale within the range.
 */
using ValraRen.VirtualDatabase.DataModel;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ValraRen.Model.Elemento;

public partial class Estado : IElemento, IElementoFiltro
{
    public Dictionary<ValraRen.VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, bool todasAsVendas)
    {
        IEnumerable<ValraRen.VirtualDatabase.DataModel.Estado> estados = !todasAsVendas
            ? _virtualDatabase.Estados
            : _virtualDatabase.TodosEstados;

        IEnumerable<VirtualDatabase.DataModel.Cidade> cidades = !todasAsVendas
            ? _virtualDatabase.Cidades
            : _virtualDatabase.TodasCidades;

        // Inner joins drop entities whose clients match no city, so those entities are absent from
        // the dictionary rather than mapped to 0. For example, an entity with clients in two
        // cities of state 5 and one city of state 7 gets the boxed value 2.
        return estados.Join(cidades, estado => estado.ID, cidade => cidade.EstadoID, (estado, cidade) => new { estado, cidade })
                      .Join(elemento.GetQueryClientes(todasAsVendas), a => a.cidade.ID, entidade => entidade.cliente.CidadeID, (a, entidade) => new { a, entidade })
                      .GroupBy(a => a.entidade.Item1, a => a.a.estado)
                      .Select(g => new { Elemento = g.Key, Estados = g.Select(x => x.ID).Distinct().Count() })
                      .ToDictionary(x => x.Elemento, x => (object)x.Estados);
    }

    public Dictionary<ValraRen.VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal)
    {
        // Forwards with todasAsVendas set to false.
        return GetTotalPorEntidade(elemento, dataInicial, dataFinal, false);
    }

    public Dictionary<ValraRen.VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        var entidades = elemento.GetQueryClientes(dataInicial, dataFinal, todasAsVendas);
        // Both bounds are inclusive. If dataInicial is after dataFinal, no sale passes the filter
        // and the result is an empty dictionary.
        var vendas = (todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.VendasForaPeriodo).Where(x => x.Emissao >= dataInicial && x.Emissao <= dataFinal);

        // The extra join on vendas keeps only clients with a sale in the range. A client with
        // several sales repeats its state row, and the Distinct on state ID collapses those
        // repeats.
        return (todasAsVendas ? _virtualDatabase.TodosEstados : _virtualDatabase.EstadosForaPeriodo).Join(todasAsVendas ? _virtualDatabase.TodasCidades : _virtualDatabase.CidadesForaPeriodo, 
                                                        estado => estado.ID, 
                                                        cidade => cidade.EstadoID, 
                                                        (estado, cidade) => new { estado, cidade })
                              .Join(entidades, a => a.cidade.ID, entidade => entidade.cliente.CidadeID, (a, entidade) => new { a, entidade })
                              .Join(vendas, a => a.entidade.cliente.ID, venda => venda.ClienteID, (a, venda) => new { a, venda })
                              .GroupBy(a => a.a.entidade.Item1, a => a.a.a.estado)
                              .Select(g => new { Elemento = g.Key, Estados = g.Select(x => x.ID).Distinct().Count() })
                              .ToDictionary(x => x.Elemento, x => (object)x.Estados);
    }

    public Dictionary<ValraRen.VirtualDatabase.DataModel.Entidade, object> GetTotalPorEntidade(IElementoFiltro elemento, IEnumerable<ValraRen.VirtualDatabase.DataModel.Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        // This overload always uses EstadosForaPeriodo and CidadesForaPeriodo. Which clients take
        // part comes from the supplied vendas and vendasProdutos through GetQueryClientes.
        return _virtualDatabase.EstadosForaPeriodo.Join(_virtualDatabase.CidadesForaPeriodo,
                                                        estado => estado.ID,
                                                        cidade => cidade.EstadoID,
                                                        (estado, cidade) => new { estado, cidade })
                              .Join(elemento.GetQueryClientes(vendas, vendasProdutos), a => a.cidade.ID, entidade => entidade.cliente.CidadeID, (a, entidade) => new { a, entidade })
                              .GroupBy(a => a.entidade.Item1, a => a.a.estado)
                              .Select(g => new { Elemento = g.Key, Estados = g.Select(x => x.ID).Distinct().Count() })
                              .ToDictionary(x => x.Elemento, x => (object)x.Estados);
    }

    public IEnumerable<(ValraRen.VirtualDatabase.DataModel.Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos()
    {
        // Forwards to the overload taking a flag, passing false.
        return GetQueryVendasProdutos(false);
    }
}
