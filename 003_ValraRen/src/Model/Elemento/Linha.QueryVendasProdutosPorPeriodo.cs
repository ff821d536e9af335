/*
 * Pairs each product sale with the line its product belongs to, returning the line as an Entidade
 * beside the VendaProduto. Both overloads chain inner joins from line to product, product sale and
 * sale, so a record with no match at any step drops out. Results are lazy LINQ queries that read
 * the _virtualDatabase sources only when enumerated.
 */
namespace ValraRen.Model.Elemento;

using System;
using System.Collections.Generic;
using System.Linq;
using ValraRen.VirtualDatabase.DataModel;

public partial class Linha : IElemento, IElementoFiltro
{
  public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(DateOnly dataInicial, DateOnly dataFinal,
    bool todasAsVendas)
  {
    // The one flag picks all four sources, so the joins use either only the full sets or only the
    // out-of-period sets.
    var linhas = todasAsVendas
      ? _virtualDatabase.TodasLinhas
      : _virtualDatabase.LinhasForaPeriodo;

    var produtos = todasAsVendas
      ? _virtualDatabase.TodosProdutos
      : _virtualDatabase.ProdutosForaPeriodo;

    var linhaProdutos = from linha in linhas
      join produto in produtos on linha.ID equals produto.LinhaID
      select new { linha, produto };

    var vendasProdutos = todasAsVendas
      ? _virtualDatabase.TodasVendasProduto
      : _virtualDatabase.VendasProdutoForaPeriodo;

    var produtosVendasProdutos = from a in linhaProdutos
      join vendaProduto in vendasProdutos on a.produto.ID equals vendaProduto.ProdutoID
      select new { a, vendaProduto };

    var vendas = todasAsVendas
      ? _virtualDatabase.TodasVendas
      : _virtualDatabase.VendasForaPeriodo;

    var produtosVendasProdutosVendas =
      from a in produtosVendasProdutos
      join venda in vendas on a.vendaProduto.VendaID equals venda.ID
      where venda.Emissao >= dataInicial && venda.Emissao <= dataFinal
      select new { a, venda };

    return from a in produtosVendasProdutosVendas
      select ((Entidade)a.a.a.linha, a.a.vendaProduto);
  }

  /// <summary>
  /// Lines and products always come from the out-of-period sets, the caller supplies both sales
  /// collections, and no date filter applies.
  /// </summary>
  public IEnumerable<(Entidade entidade, VendaProduto vendaProduto)> GetQueryVendasProdutos(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
  {
    var produtosVendasProdutos = from linha in _virtualDatabase.LinhasForaPeriodo
      join produto in _virtualDatabase.ProdutosForaPeriodo on linha.ID equals produto.LinhaID
      join vendaProduto in vendasProdutos on produto.ID equals vendaProduto.ProdutoID
      select new { linha, vendaProduto };

    // This join keeps only product sales whose VendaID matches a given sale; the sale itself is
    // not returned.
    return from a in produtosVendasProdutos
      join venda in vendas on a.vendaProduto.VendaID equals venda.ID
      select ((Entidade)a.linha, a.vendaProduto);
  }

  public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes() => GetQueryClientes(false);
}
