/*
 * Groups sales by the product's ProdutoCampo1 record, which becomes the dictionary key as an
 * Entidade. Both GetVendasPorEntidade overloads chain the same inner joins: ProdutoCampo1 to
 * Produto on Campo1ID, Produto to VendaProduto on ProdutoID, and VendaProduto to Venda on VendaID.
 * The first overload reads its collections from _virtualDatabase and filters them by emission
 * date. The second takes the sales and item lines from the caller and does not filter by date.
 */
using ValraRen.VirtualDatabase.DataModel;
using ValraRen.VirtualDatabase;

namespace ValraRen.Model.Elemento;

public partial class ProdutoCampo1 : IElemento, IElementoFiltro
{

  public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(DateOnly dataInicial, DateOnly dataFinal, bool todasAsVendas)
  {
    IEnumerable<VirtualDatabase.DataModel.ProdutoCampo1> produtosCampos1 = !todasAsVendas ? _virtualDatabase.ProdutosCampos1ForaPeriodo : _virtualDatabase.TodosProdutosCampos1;
    IEnumerable<VirtualDatabase.DataModel.Produto> produtos = !todasAsVendas ? _virtualDatabase.ProdutosForaPeriodo : _virtualDatabase.TodosProdutos;

    // This is an inner join, so a product whose Campo1ID matches no ProdutoCampo1 is dropped, and
    // so are its sales.
    var produtosCampo1 = produtosCampos1.Join(produtos, x => x.ID, y => y.Campo1ID, (ProdutoCampo1, produto) => new
    {
      ProdutoCampo1,
      produto
    });

    IEnumerable<VendaProduto> vendasProduto = !todasAsVendas ? _virtualDatabase.VendasProdutoForaPeriodo : _virtualDatabase.TodasVendasProduto;

    // Each sale item line of a matched product gives one row here. A Venda with three item lines
    // for products of the same ProdutoCampo1 will therefore appear three times in that key's list.
    var produtosCampo1VendasProduto = produtosCampo1.Join(vendasProduto,
                                                                       x => x.produto.ID,
                                                                       y => y.ProdutoID,
                                                                       (a, vendaProduto) => new
                                                                       {
                                                                         a,
                                                                         vendaProduto
                                                                       }
                                                                     );

    // The ProdutoCampo1 value sits at a.a.a in the row built below, because each join wraps the
    // previous row as "a".
    IEnumerable<Venda> vendas = !todasAsVendas ? _virtualDatabase.VendasForaPeriodo : _virtualDatabase.TodasVendas;

    // Both date bounds are inclusive. With dataInicial 1 March and dataFinal 31 March, a sale
    // issued on 31 March is kept and one issued on 1 April is not. Only a ProdutoCampo1 with at
    // least one sale left after the filter becomes a key. GroupBy gives distinct keys, so
    // ToDictionary gets no duplicates.
    return
    produtosCampo1VendasProduto.Join(vendas,
                                      x => x.vendaProduto.VendaID,
                                      y => y.ID,
                                      (a, venda) => new
                                      {
                                        a,
                                        venda
                                      }
                                    )
                               .Where(a => a.venda.Emissao >= dataInicial && a.venda.Emissao <= dataFinal)
                               .GroupBy(a => a.a.a.ProdutoCampo1, a => a.venda)
                               .Select(g => new
                               {
                                 ProdutoCampo1 = g.Key,
                                 Vendas = g.Select(x => x)
                               }
                                      )
                               .ToDictionary(x => x.ProdutoCampo1 as Entidade, x => x.Vendas);

  }

  /// <summary>
  /// The product tables always come from the full collections, but only the supplied item lines and
  /// sales are matched. Any date restriction must already be applied to the inputs.
  /// </summary>
  public Dictionary<Entidade, IEnumerable<Venda>> GetVendasPorEntidade(IEnumerable<Venda> vendas, IEnumerable<VendaProduto> vendasProdutos)
  {

    var produtosCampo1 = _virtualDatabase.TodosProdutosCampos1.Join(_virtualDatabase.TodosProdutos,
                                                                          x => x.ID,
                                                                          y => y.Campo1ID,
                                                                          (ProdutoCampo1, produto) => new
                                                                          {
                                                                            ProdutoCampo1,
                                                                            produto
                                                                          });

    var produtosCampo1VendasProduto = produtosCampo1.Join(vendasProdutos,
                                                                       x => x.produto.ID,
                                                                       y => y.ProdutoID,
                                                                       (a, vendaProduto) => new
                                                                       {
                                                                         a,
                                                                         vendaProduto
                                                                       }
                                                                     );

    // This uses the same grouping as the dated overload, without the Emissao filter. An empty
    // vendas or vendasProdutos yields an empty dictionary.
    return
    produtosCampo1VendasProduto.Join(vendas,
                                      x => x.vendaProduto.VendaID,
                                      y => y.ID,
                                      (a, venda) => new
                                      {
                                        a,
                                        venda
                                      }
                                    )
                               .GroupBy(a => a.a.a.ProdutoCampo1, a => a.venda)
                               .Select(g => new
                               {
                                 ProdutoCampo1 = g.Key,
                                 Vendas = g.Select(x => x)
                               }
                                      )
                               .ToDictionary(x => x.ProdutoCampo1 as Entidade, x => x.Vendas);

  }

  /// <summary>
  /// Calls the overload that takes a bool, passing false.
  /// </summary>
  public Dictionary<Entidade, IEnumerable<VirtualDatabase.DataModel.Cliente>> GetClientesPorEntidade() => GetClientesPorEntidade(false);
}
