/*
 * Builds deferred LINQ inner joins that link each product-sale line to its product's subgroup and
 * pair that subgroup, as an Entidade, with the line. Data comes from the virtual database's
 * out-of-period sets, its full sets, or sales the caller passes in.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;
using Serilog;

namespace ValraRen.Model.Elemento;

public partial class Subgrupo
{
    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
    {
        IEnumerable<VirtualDatabase.DataModel.Subgrupo> _subgrupos = !todasAsVendas ? _virtualDatabase.SubgruposForaPeriodo : _virtualDatabase.TodosSubgrupos;
        IEnumerable<VirtualDatabase.DataModel.Produto> _produtos = !todasAsVendas ? _virtualDatabase.ProdutosForaPeriodo : _virtualDatabase.TodosProdutos;
        // This is an inner join, so products without a matching subgroup are dropped.
        var _subgruposProdutos = _subgrupos.Join(_produtos, subgrupo => subgrupo.ID, produto => produto.SubgrupoID, (subgrupo, produto) => new { subgrupo, produto });

        IEnumerable<VendaProduto> _vendasProdutos = !todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto;
        var _subgruposProdutosVendasProdutos = _subgruposProdutos.Join(_vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a.subgrupo, a.produto, vendaProduto });

        IEnumerable<Venda> _vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;
        // The date bounds are inclusive, so a sale issued exactly on dataFinal is kept.
        return _subgruposProdutosVendasProdutos.Join(_vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new { a.subgrupo, a.produto, a.vendaProduto, venda })
            .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
            .Select(a => new ValueTuple<Entidade, VendaProduto>(a.subgrupo, a.vendaProduto));
    }

    public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
    {
        // Subgroups and products always come from the out-of-period sets here, so lines for
        // products missing from those sets yield no pair.
        var _subgruposProdutos = _virtualDatabase.SubgruposForaPeriodo.Join(_virtualDatabase.ProdutosForaPeriodo, subgrupo => subgrupo.ID, produto => produto.SubgrupoID, (subgrupo, produto) => new { subgrupo, produto });
        var _subgruposProdutosVendasProdutos = _subgruposProdutos.Join(vendasProdutos, a => a.produto.ID, vendaProduto => vendaProduto.ProdutoID, (a, vendaProduto) => new { a.subgrupo, a.produto, vendaProduto });

        return _subgruposProdutosVendasProdutos.Join(vendas, a => a.vendaProduto.VendaID, venda => venda.ID, (a, venda) => new ValueTuple<Entidade, VendaProduto>(a.subgrupo, a.vendaProduto));
    }

    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes()
    {
        // Passes false to the overload that takes a bool.
        return GetQueryClientes(false);
    }
}
