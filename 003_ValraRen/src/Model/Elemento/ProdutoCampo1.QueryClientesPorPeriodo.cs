/*
 * Builds lazy LINQ queries that pair each Campo 1 item with the client of every sale containing
 * one of its products. Both overloads chain the same inner joins: Campo 1 item to product by
 * Campo1ID, product to sale line by ProdutoID, sale line to sale by VendaID, and sale to client by
 * ClienteID. The first overload picks its sources from the virtual database using todasAsVendas
 * and filters by emission date. The second takes sales and sale lines from the caller. Nothing
 * deduplicates, so a pair repeats once per matching sale line.
 */
using ValraRen.VirtualDatabase.DataModel;
using Cyreren.Helpers;

namespace ValraRen.Model.Elemento;

/// <summary>
///     Classe que representa os produtos pelo Campo 1 para inclusão no Filtro.
/// </summary>
public partial class ProdutoCampo1
    : IElemento, IElementoFiltro
{
    /// <summary>
    ///     Consulta as vendas de produtos do Campo 1 que devem ser consideradas, separados por cliente
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(DateOnly dataInicial, DateOnly dataFinal,
        bool todasAsVendas)
    {
        // The same flag chooses each of the four sources, so the joins read either the complete
        // sets or the fora-periodo sets.
        var elemento = todasAsVendas
            ? _virtualDatabase.TodosProdutosCampos1
            : _virtualDatabase.ProdutosCampos1ForaPeriodo;

        var produto = todasAsVendas
            ? _virtualDatabase.TodosProdutos
            : _virtualDatabase.ProdutosForaPeriodo;

        // This is an inner join. A Campo 1 item with no product is dropped, and one with three
        // products yields three rows.
        var produtosCampos1 = from ProdutoCampo1 in elemento
                              join produto2 in produto
                                  on ProdutoCampo1.ID equals produto2.Campo1ID
                              select new
                              {
                                  ProdutoCampo1 = ProdutoCampo1,
                                  produto = produto2
                              };


        var vendaProduto = todasAsVendas
            ? _virtualDatabase.TodasVendasProduto
            : _virtualDatabase.VendasProdutoForaPeriodo;

        // Each row is repeated for every sale line of its product, and products without sale lines
        // disappear here.
        var comVendaProduto = from a in produtosCampos1
                              join vendaProduto2 in vendaProduto
                                  on a.produto.ID equals vendaProduto2.ProdutoID
                              select new
                              {
                                  a = a,
                                  vendaProduto = vendaProduto2
                              };


        var venda = todasAsVendas
            ? _virtualDatabase.TodasVendas
            : _virtualDatabase.VendasForaPeriodo;

        // A sale line whose VendaID matches no sale in the chosen set is dropped.
        var comVenda = from a in comVendaProduto
                       join venda2 in venda
                           on a.vendaProduto.VendaID equals venda2.ID
                       select new
                       {
                           a = a,
                           venda = venda2
                       };


        var cliente = todasAsVendas
            ? _virtualDatabase.TodosClientes
            : _virtualDatabase.ClientesForaPeriodo;

        // The date filter runs after the client join and is inclusive at both ends, so a sale
        // emitted exactly on dataFinal is kept.
        return from a in comVenda
               join cliente2 in cliente
                   on a.venda.ClienteID equals cliente2.ID
               select new
               {
                   // The Campo 1 item is reached below as comCliente.a.a.a: the client row, then
                   // the sale row, then the sale line row, then the item and product pair.
                   a = a,
                   cliente = cliente2
               }
            into comCliente
               where comCliente!.a.venda.Emissao >= dataInicial
                     && comCliente!.a.venda.Emissao <= dataFinal
               select (Entidade: (Entidade)comCliente!.a.a.a.ProdutoCampo1, Cliente: comCliente.cliente)
            into a
               select a;
    }

    /// <summary>
    ///     Consulta as vendas de produtos que devem ser considerados, de acordo com a lista de produtos informada
    /// </summary>
    public IEnumerable<(Entidade entidade, VirtualDatabase.DataModel.Cliente cliente)> GetQueryClientes(IEnumerable<Venda> vendas,
        IEnumerable<VendaProduto> vendasProdutos)
    {
        // There is no flag and no date filter here. The catalog and the clients always come from
        // the fora-periodo sets, and only the caller's sales and lines decide which rows appear.
        var produto = from ProdutoCampo1 in _virtualDatabase.ProdutosCampos1ForaPeriodo
                      join produto2 in _virtualDatabase.ProdutosForaPeriodo
                          on ProdutoCampo1.ID equals produto2.Campo1ID
                      select new
                      {
                          ProdutoCampo1 = ProdutoCampo1,
                          produto = produto2
                      };

        var comVendaProduto = from a in produto
                              join vendaProduto in vendasProdutos
                                  on a.produto.ID equals vendaProduto.ProdutoID
                              select new
                              {
                                  a = a,
                                  vendaProduto = vendaProduto
                              };

        var comVenda = from a in comVendaProduto
                       join venda in vendas
                           on a.vendaProduto.VendaID equals venda.ID
                       select new
                       {
                           a = a,
                           venda = venda
                       };

        // The item is cast to Entidade so that both overloads return the same tuple type.
        return from a in comVenda
               join cliente in _virtualDatabase.ClientesForaPeriodo
                   on a.venda.ClienteID equals cliente.ID
               select (Entidade: (Entidade)a.a.a.ProdutoCampo1, Cliente: cliente);
    }
}
