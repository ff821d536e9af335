/*
 * Maps each product group to the customers who bought its products. It chains inner joins from
 * groups through products, sale lines and sales to customers, then groups the customers by group.
 * The flag switches every source together between the full sets and the default ones. The date
 * overload forwards to the dated, flagged version.
 */
using System.Collections.Immutable;
using ValraRen.VirtualDatabase.DataModel;

namespace ValraRen.Model.Elemento;

public partial class Grupo : IElemento, IElementoFiltro
{
    /// <summary>
    /// A customer is listed once per matching sale line, so two lines from one group put that
    /// customer there twice.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(bool todasAsVendas)
    {
        var grupos = todasAsVendas ? _virtualDatabase.TodosGrupos : _virtualDatabase.Grupos;

        var produtos = todasAsVendas ? _virtualDatabase.TodosProdutos : _virtualDatabase.Produtos;

        var gruposEProdutos = grupos.Join(produtos,
               grupo => grupo.ID,
               produto => produto.GrupoID,
           (grupo, produto) => new { grupo, produto });


        var vendasProduto = todasAsVendas ? _virtualDatabase.TodasVendasProduto : _virtualDatabase.VendasProduto;

        // Sale lines whose product is missing from the chosen products drop out here.
        var gruposEVendasProduto = gruposEProdutos.Join(vendasProduto,
           gp => gp.produto.ID,
           vendaProduto => vendaProduto.ProdutoID,
           (gp, vendaProduto) => new { gp, vendaProduto }
        );

        var vendas = todasAsVendas ? _virtualDatabase.TodasVendas : _virtualDatabase.Vendas;

        var gpVendaECliente = gruposEVendasProduto.Join(vendas,
           gpEVp => gpEVp.vendaProduto.VendaID,
           venda => venda.ID,
           (gpEVp, venda) => new { gpEVp, venda }
        );

        var clientes = todasAsVendas ? _virtualDatabase.TodosClientes : _virtualDatabase.Clientes;

        // Inner joins drop any group with no matching sale or customer, so such groups are absent
        // from the dictionary rather than mapped to an empty list.
        return gpVendaECliente.Join(
            clientes,
            gpVendaEClientes => gpVendaEClientes.venda.ClienteID,
            cliente => cliente.ID,
            (gpVendaEClientes, cliente) => new
            {
                Grupo = gpVendaEClientes.gpEVp.gp.grupo,
                cliente
            })
            .GroupBy(x => x.Grupo, x => x.cliente)
            .Select(g => new { Grupo = g.Key, Clientes = g.Select(x => x) })
            .ToDictionary(x => (Entidade)x.Grupo, x => x.Clientes);
    }

    /// <summary>
    /// Passing false means the date range is applied over the ForaPeriodo sets, not over every
    /// sale.
    /// </summary>
    public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade(DateOnly dataInicial, DateOnly dataFinal) => GetClientesPorEntidade(dataInicial, dataFinal, false);
}
